/*
 * Parses Well-Known Text into Geometry objects and writes Geometry objects back as text. Parsing
 * works by recursive descent. ReadGeometryTaggedText reads the type keyword, then a Read*Text
 * method consumes either EMPTY or a parenthesized body from a shared WKTStreamTokenizer. Each
 * helper advances the stream by the tokens it expects and throws Exception on anything else. Lists
 * of coordinates, rings or members are read in a loop that continues while the next token is a
 * comma and stops at ')'. Writing mirrors this: AppendGeometryTaggedText picks the keyword from
 * the runtime type, and each Append*Text emits EMPTY or a comma-separated body, recursing for
 * nested geometries.
 */
using System;
using System.IO;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls.Formatters
{
	/// <summary>
	/// Reads and writes geometries in Well-Known Text format.
	/// </summary>
	public class WKT
	{
	    /// <summary>
		/// Creates a Geometry from a WKT string.
		/// </summary>
		/// <param name="wellKnownText">A geometry in Well-Known-Text format.</param>
		/// <returns>A Geometry read from "wellKnownText".</returns>
        /// <exception cref="Exception"> Thrown if a parsing problem occurs.</exception>
		public static Geometry Parse (string wellKnownText) 
		{
			// The string is wrapped in a StringReader so that both Parse overloads share the
			// TextReader path.
			StringReader reader= new StringReader(wellKnownText);
			return Parse(reader);
		}

		/// <summary>
		/// Converts a Well-Known Text representation to a Geometry.
		/// </summary>
		/// <param name="reader">A Reader which will return a Well-Known Text representation one character at a time.</param>
		/// <returns>A Geometry read from "reader".</returns>
        /// <exception cref="Exception"> Thrown if a parsing problem occurs.</exception>
		public static Geometry Parse (TextReader reader) 
		{
            // One tokenizer instance is passed through every read helper, and its stream position
            // is the only state they share. Helpers must therefore be called in the order the
            // grammar dictates, each picking up exactly where the previous one stopped.
            WKTStreamTokenizer tokenizer = new WKTStreamTokenizer(reader);
            return ReadGeometryTaggedText(tokenizer);
        }

		/// <summary>
		/// Converts a Geometry to its well-known text representation.
		/// </summary>
		/// <param name="geometry"> A Geometry to process.</param>
		/// <returns>A "Geometry Tagged Text" string (see the OpenGIS Simple
		/// Features Specification), with no newlines.</returns>
		public static  string Write (Geometry geometry) 
		{
			StringWriter writer= new StringWriter();
			// Delegates to the writer overload. The result contains no newlines because the
			// helpers only ever call Write.
			Write(geometry, writer);
			return writer.ToString();		
		}

		/// <summary>
		/// Converts a Geometry to its well-known text representation.
		/// </summary>
		/// <param name="geometry"> A Geometry to process.</param>
		/// <param name="writer"> A StringWriter to write the text representation to.</param>
		public static void Write (Geometry geometry, StringWriter writer) 
		{
			// A null geometry ends in NullReferenceException and an unrecognised geometry type
			// ends in NotSupportedException, both raised by the dispatcher.
			AppendGeometryTaggedText(geometry, writer);
		}

        /// <summary> 
        /// Reads a parenthesized, comma separated list of coordinates, or "EMPTY".
        /// </summary>
        /// <param name="tokenizer"> The tokenizer streaming the WKT</param>
        /// <returns>The coordinates read; an empty list for "EMPTY".</returns>
		private static System.Collections.Generic.List<Point> GetCoordinates(WKTStreamTokenizer tokenizer)
		{
			System.Collections.Generic.List<Point> coords = new System.Collections.Generic.List<Point>(); 
			// The opening '(' is consumed here, so callers must not read it themselves.
			// ReadPolygonText reads the polygon's own '(' and then leaves each ring's '(' to this
			// call.
			string nextToken = GetNextEmptyOrOpener(tokenizer);
            if (nextToken == "EMPTY") 
            {
                return coords;
            }
            // Exactly two numbers are read per coordinate, X then Y, because C# evaluates
            // arguments left to right. A third value in a coordinate would reach
            // GetNextCloserOrComma and throw.
            Point coord = new Point(GetNextNumber(tokenizer), GetNextNumber(tokenizer));
            coords.Add(coord);
            // Trace for '(0 0, 1 1)': '(' is read, then 0 and 0. The ',' enters the loop, which
            // reads 1 and 1, then ')' ends the loop and two points are returned.
            nextToken = GetNextCloserOrComma(tokenizer);
            while (nextToken == ",") 
            {
                Point newCoord = new Point(GetNextNumber(tokenizer), GetNextNumber(tokenizer));
                coords.Add(newCoord);
                nextToken = GetNextCloserOrComma(tokenizer);
            }
            return coords;
        }

        /// <summary>
        /// Reads the next Double from the tokenizer.
        /// </summary>
        /// <param name="tokenizer"> The tokenizer streaming the WKT</param>
        /// <returns>The <code>Double</code> value of the next token in the stream.</returns>
		private static  Double GetNextNumber(WKTStreamTokenizer tokenizer) 
		{
			// Each call consumes exactly one token from the shared stream.
			tokenizer.NextToken();
			return tokenizer.GetNumericValue();
		}

		/// <summary>
		/// Returns the next "EMPTY" or "(" in the stream as uppercase text.
		/// </summary>
		/// <param name="tokenizer"> The tokenizer streaming the WKT</param>
		/// <returns>The next "EMPTY" or "(" in the stream as uppercase text.</returns>
		/// <exception cref="Exception"> If the next token is not "EMPTY" or "(".</exception>
		private static  string GetNextEmptyOrOpener(WKTStreamTokenizer tokenizer) 
		{
			tokenizer.NextToken();
			string nextWord = tokenizer.GetStringValue();
            // On either result the tokenizer sits just past this token. After '(' the caller reads
            // the body; after EMPTY it reads nothing more for this geometry.
            if (nextWord == "EMPTY" || nextWord == "(") 
            {
                return nextWord;
            }
            throw new Exception("Expected 'EMPTY' or '(' but encountered '" + nextWord + "'");
		}

		/// <summary>
		/// Returns the next ")" or "," in the stream as uppercase text.
		/// </summary>
		/// <param name="tokenizer"> The tokenizer streaming the WKT</param>
		/// <returns>The next ")" or "," in the stream as uppercase text.</returns>
		/// <exception cref="Exception"> If the next token is not ")" or ",".</exception>
		private static  string GetNextCloserOrComma(WKTStreamTokenizer tokenizer) 
		{
			tokenizer.NextToken();
			string nextWord = tokenizer.GetStringValue();
            // A comma tells the caller's loop to read another member. A ')' ends the list and has
            // already been consumed, so the caller must not read it again.
            if (nextWord == "," || nextWord == ")") 
            {
                return nextWord;
            }
            throw new Exception("Expected ')' or ',' but encountered '" + nextWord + "'");
		}

		/// <summary>
		/// Returns the next ")" in the stream as uppercase text.
		/// </summary>
		/// <param name="tokenizer"> The tokenizer streaming the WKT</param>
		/// <returns>The next ")" in the stream as uppercase text.</returns>
		/// <exception cref="Exception"> If the next token is not ")".</exception>
		private static string GetNextCloser(WKTStreamTokenizer tokenizer) 
		{
			// Goes through GetNextWord, which uppercases word tokens and passes '(', ')' and ','
			// through unchanged. Any other token throws before the ')' test is reached.
			string nextWord = GetNextWord(tokenizer);
            if (nextWord == ")") 
            {
                return nextWord;
            }
            throw new Exception("Expected ')' but encountered '" + nextWord + "'");
		}

		/// <summary>
		/// Returns the next word in the stream.
		/// </summary>
		/// <param name="tokenizer"> The tokenizer streaming the WKT</param>
		/// <returns>The next word in the stream as uppercase text.</returns>
		/// <exception cref="Exception"> If the next token is a number or no word..</exception>
		private static  string GetNextWord(WKTStreamTokenizer tokenizer) 
		{
			// The token type decides the path: number tokens are rejected, words are uppercased,
			// and only the three list symbols are accepted among the rest.
			TokenType type= tokenizer.NextToken();
			string value= tokenizer.GetStringValue();
			if (type == TokenType.Number)
            {
				throw new Exception("Expected a number but got " + value);
			}
		    if (type == TokenType.Word)
            {
		        return value.ToUpper();
		    }
		    if (value == "(")
            {
		        return ("(");
		    }
		    if (value == ")")
		    {
		        return (")");
		    }
		    if (value == ",")
		    {
		        return (",");
		    }
		    throw new Exception("Not a valid symbol in WKT format.");
		}

		private static Geometry ReadGeometryTaggedText(WKTStreamTokenizer tokenizer) 
		{
			// The tag is uppercased before matching, so 'point (1 2)' and 'POINT (1 2)' both
			// select ReadPointText.
			tokenizer.NextToken();
			string type = tokenizer.GetStringValue().ToUpper();
		    Geometry geometry= null;
            switch (type) 
            {
                case "POINT":
                    geometry= ReadPointText(tokenizer);
                    break;
                case "LINESTRING":
                    geometry= ReadLineStringText(tokenizer);
                    break;
                case "POLYGON":
                    geometry= ReadPolygonText(tokenizer);
                    break;
                case "MULTIPOINT":
                    geometry= ReadMultiPointText(tokenizer);
                    break;
                case "MULTILINESTRING":
                    geometry= ReadMultiLineStringText(tokenizer);
                    break;
                case "MULTIPOLYGON":
                    geometry= ReadMultiPolygonText(tokenizer);
                    break;
                case "GEOMETRYCOLLECTION":
                    geometry= ReadGeometryCollectionText(tokenizer);
                    break;
                // Any other keyword, or a number or symbol where the tag should be, ends the parse
                // with an Exception that names the text read.
                default:
                    throw new Exception(string.Format("Geometrytype '{0}' is not supported.", type));
		    }
		    return geometry;
		}

        private static AbstractGeometryCollection<Polygon> ReadMultiPolygonText(WKTStreamTokenizer tokenizer) 
        {
            System.Collections.Generic.List<Polygon> polygons = new System.Collections.Generic.List<Polygon>();
            // Each polygon member carries its own parentheses. For 'MULTIPOLYGON (((0 0, 1 0, 0
            // 0)), ((5 5, 6 5, 5 5)))' the outer '(' is read here and ReadPolygonText reads each
            // member from its own '('.
            string nextToken = GetNextEmptyOrOpener(tokenizer);
            if (nextToken == "EMPTY") 
            {
                return new AbstractGeometryCollection<Polygon>(polygons);
            }
            Polygon polygon = ReadPolygonText(tokenizer);
            polygons.Add(polygon);
            nextToken = GetNextCloserOrComma(tokenizer);
            while (nextToken == ",") 
            {
                polygon = ReadPolygonText(tokenizer);
                polygons.Add(polygon);
                nextToken = GetNextCloserOrComma(tokenizer);
            }
            return new AbstractGeometryCollection<Polygon>(polygons);
        }

        private static Polygon ReadPolygonText(WKTStreamTokenizer tokenizer) 
        {
            // The Polygon is created before the body is read, so EMPTY returns it with its rings
            // as the constructor left them.
            Polygon poly = new Polygon();
            string nextToken = GetNextEmptyOrOpener(tokenizer);
            if (nextToken == "EMPTY") 
            {
                return poly;
            }
            // The first ring becomes the exterior ring and each following comma-separated ring is
            // added to InteriorRings, so ring order in the text matters.
            poly.ExteriorRing = new LinearRing(GetCoordinates(tokenizer));
            nextToken = GetNextCloserOrComma(tokenizer);
            while (nextToken == ",") 
            {
                poly.InteriorRings.Add(new LinearRing(GetCoordinates(tokenizer)));
                nextToken = GetNextCloserOrComma(tokenizer);
            }
            return poly;
        }

        private static Point ReadPointText(WKTStreamTokenizer tokenizer) 
        {
            // 'POINT EMPTY' yields a Point from the parameterless constructor, not null.
            string nextToken = GetNextEmptyOrOpener(tokenizer);
            if (nextToken == "EMPTY") 
            {
                return new Point();
            }
            Point coordinate = new Point(GetNextNumber(tokenizer), GetNextNumber(tokenizer));
            // A point body holds a single coordinate, so the next token must be ')'. For '(1 2, 3
            // 4)' the ',' makes this call throw.
            GetNextCloser(tokenizer);
            return coordinate;
        }

        private static AbstractGeometryCollection<Point> ReadMultiPointText(WKTStreamTokenizer tokenizer) 
        {
            System.Collections.Generic.List<Point> points = new System.Collections.Generic.List<Point>();
            string nextToken = GetNextEmptyOrOpener(tokenizer);
            if (nextToken == "EMPTY") 
            {
                return new AbstractGeometryCollection<Point>(points);
            }
            // Member points are bare coordinate pairs without their own parentheses. For example,
            // 'MULTIPOINT (1 2, 3 4)' gives two points, the same shape AppendMultiPointText
            // writes.
            points.Add(new Point(GetNextNumber(tokenizer), GetNextNumber(tokenizer)) );
            nextToken = GetNextCloserOrComma(tokenizer);
            while (nextToken == ",") 
            {
                points.Add(new Point(GetNextNumber(tokenizer), GetNextNumber(tokenizer)));
                nextToken = GetNextCloserOrComma(tokenizer);
            }
            return new AbstractGeometryCollection<Point>(points);
        }

        private static AbstractGeometryCollection<LineString> ReadMultiLineStringText(WKTStreamTokenizer tokenizer) 
        {
            System.Collections.Generic.List<LineString> lineStrings = new System.Collections.Generic.List<LineString>();
            string nextToken = GetNextEmptyOrOpener(tokenizer);
            if (nextToken == "EMPTY") 
            {
                return new AbstractGeometryCollection<LineString>(lineStrings);
            }
            // Each line string reads its own '(' through GetCoordinates, as in 'MULTILINESTRING
            // ((0 0, 1 1), (2 2, 3 3))'.
            lineStrings.Add(ReadLineStringText(tokenizer));
            nextToken = GetNextCloserOrComma(tokenizer);
            while (nextToken == ",") 
            {
                lineStrings.Add(ReadLineStringText(tokenizer));
                nextToken = GetNextCloserOrComma(tokenizer);
            }            
            return new AbstractGeometryCollection<LineString>(lineStrings);
        }

        private static LineString ReadLineStringText(WKTStreamTokenizer tokenizer) 
        {
            // A line string body is just a coordinate list, so 'LINESTRING EMPTY' gives a
            // LineString built from an empty list.
            return new LineString(GetCoordinates(tokenizer));
        }

        private static AbstractGeometryCollection<Geometry> ReadGeometryCollectionText(WKTStreamTokenizer tokenizer) 
        {
            System.Collections.Generic.List<Geometry> geometries = new System.Collections.Generic.List<Geometry>();
            string nextToken = GetNextEmptyOrOpener(tokenizer);
            if (nextToken.Equals("EMPTY")) 
            {
                return new AbstractGeometryCollection<Geometry>(geometries);
            }
            // Members are full tagged geometries read by recursing into ReadGeometryTaggedText, so
            // collections may nest, for example 'GEOMETRYCOLLECTION (POINT (1 2),
            // GEOMETRYCOLLECTION EMPTY)'.
            geometries.Add(ReadGeometryTaggedText(tokenizer));
            nextToken = GetNextCloserOrComma(tokenizer);
            while (nextToken.Equals(",")) 
            {
                geometries.Add(ReadGeometryTaggedText(tokenizer));
                nextToken = GetNextCloserOrComma(tokenizer);
            }
            return new AbstractGeometryCollection<Geometry>(geometries);
        }

        private static void AppendGeometryTaggedText(Geometry geometry, StringWriter writer) 
        {
            // Only the top-level geometry and members of GEOMETRYCOLLECTION pass through this
            // check. Null members of MULTILINESTRING and MULTIPOLYGON instead reach per-type
            // writers that print EMPTY.
            if (geometry == null) 
            {
                throw new NullReferenceException("Cannot write Well-Known Text: geometry was null");
            }

            if (geometry is Point)
            {
                Point point = geometry as Point;
                AppendPointTaggedText(point, writer);
                return;
            }
            if (geometry is LineString)
            {
                AppendLineStringTaggedText(geometry as LineString, writer);
                return;
            }
            if (geometry is Polygon)
            {
                AppendPolygonTaggedText(geometry as Polygon, writer);
                return;
            }
            // Generic class types are invariant, so each collection branch matches only its own
            // element type argument. An AbstractGeometryCollection<Geometry> that holds only
            // points is still written as GEOMETRYCOLLECTION.
            if (geometry is AbstractGeometryCollection<Point>)
            {
                AppendMultiPointTaggedText(geometry as AbstractGeometryCollection<Point>, writer);
                return;
            }
            if (geometry is AbstractGeometryCollection<LineString>)
            {
                AppendMultiLineStringTaggedText(geometry as AbstractGeometryCollection<LineString>, writer);
                return;
            }
            if (geometry is AbstractGeometryCollection<Polygon>)
            {
                AppendMultiPolygonTaggedText(geometry as AbstractGeometryCollection<Polygon>, writer);
                return;
            }
            if (geometry is AbstractGeometryCollection<Geometry>)
            {
                AppendGeometryCollectionTaggedText(geometry as AbstractGeometryCollection<Geometry>, writer);
                return;
            }
            throw new NotSupportedException("Unsupported Geometry implementation:" + geometry.GetType().Name);
        }

        private static void AppendPointTaggedText(Point coordinate, StringWriter writer) 
        {
            // Each keyword is followed by one space that separates it from the body, giving 'POINT
            // (1 2)' or 'POINT EMPTY'.
            writer.Write("POINT ");
            AppendPointText(coordinate, writer);
        }

        private static void AppendLineStringTaggedText(LineString lineString, StringWriter writer) 
        {
            writer.Write("LINESTRING ");
            AppendLineStringText(lineString, writer);
        }

        private static void AppendPolygonTaggedText(Polygon polygon, StringWriter writer) 
        {
            writer.Write("POLYGON ");
            AppendPolygonText(polygon, writer);
        }

        private static void AppendMultiPointTaggedText(AbstractGeometryCollection<Point> multipoint, StringWriter writer) 
        {
            writer.Write("MULTIPOINT ");
            AppendMultiPointText(multipoint, writer);
        }

        private static void AppendMultiLineStringTaggedText(AbstractGeometryCollection<LineString> multiLineString, StringWriter writer) 
        {
            writer.Write("MULTILINESTRING ");
            AppendMultiLineStringText(multiLineString, writer);
        }

        private static void AppendMultiPolygonTaggedText(AbstractGeometryCollection<Polygon> multiPolygon, StringWriter writer) 
        {
            writer.Write("MULTIPOLYGON ");
            AppendMultiPolygonText(multiPolygon, writer);
        }

        private static void AppendGeometryCollectionTaggedText(AbstractGeometryCollection<Geometry> geometryCollection, StringWriter writer) 
        {
            writer.Write("GEOMETRYCOLLECTION ");
            AppendGeometryCollectionText(geometryCollection, writer);
        }

        private static void AppendPointText(Point coordinate, StringWriter writer) 
        {
            // A null point is written as EMPTY. The parser reads that back as a Point, not as
            // null.
            if (coordinate == null) 
            {
                writer.Write("EMPTY");
            } 
            else 
            {
                writer.Write("(");
                AppendCoordinate(coordinate, writer);
                writer.Write(")");
            }
        }

        private static void AppendCoordinate(Point coordinate, StringWriter writer) 
        {
            // X and Y are separated by a single space, the layout GetCoordinates reads back.
            writer.Write(WriteNumber(coordinate.X) + " " + WriteNumber(coordinate.Y));
        }

        private static string WriteNumber(double d) 
        {
            return d.ToString(Util.NFormat);
        }

        private static void AppendLineStringText(LineString lineString, StringWriter writer) 
        {
            // Both a null and an empty line string print EMPTY. Otherwise the vertices are joined
            // by ', ', so two vertices give '(0 0, 1 1)'.
            if (lineString == null || lineString.IsEmpty()) 
            {
                writer.Write("EMPTY");
            } 
            else 
            {
                writer.Write("(");
                for (int i = 0; i < lineString.NumPoints; i++) 
                {
                    // The separator goes before every vertex except the first, so the list has no
                    // leading or trailing comma.
                    if (i > 0) 
                    {
                        writer.Write(", ");
                    }
                    AppendCoordinate(lineString.Vertices[i], writer);
                }
                writer.Write(")");
            }
        }

        private static void AppendPolygonText(Polygon polygon, StringWriter writer) 
        {
            if (polygon == null || polygon.IsEmpty()) 
            {
                writer.Write("EMPTY");
            } 
            else 
            {
                writer.Write("(");
                // Rings are written without the LINESTRING keyword, only their bracketed
                // coordinates, giving 'POLYGON ((0 0, 4 0, 4 4, 0 0), (1 1, 2 1, 1 1))'.
                AppendLineStringText(polygon.ExteriorRing, writer);
                for (int i = 0; i < polygon.InteriorRings.Count; i++) 
                {
                    // Every interior ring is preceded by a separator because the exterior ring is
                    // always written first.
                    writer.Write(", ");
                    AppendLineStringText(polygon.InteriorRings[i], writer);
                }
                writer.Write(")");
            }
        }

        private static void AppendMultiPointText(AbstractGeometryCollection<Point> multiPoint, StringWriter writer) 
        {
            if (multiPoint == null || multiPoint.IsEmpty()) 
            {
                writer.Write("EMPTY");
            } 
            else 
            {
                writer.Write("(");
                for (int i = 0; i < multiPoint.Collection.Count; i++) 
                {
                    if (i > 0) 
                    {
                        writer.Write(", ");
                    }
                    // Points go out as bare pairs with no parentheses, matching what
                    // ReadMultiPointText expects.
                    AppendCoordinate(multiPoint[i], writer);
                }
                writer.Write(")");
            }
        }

        private static void AppendMultiLineStringText(AbstractGeometryCollection<LineString> multiLineString, StringWriter writer) 
        {
            if (multiLineString == null || multiLineString.IsEmpty()) 
            {
                writer.Write("EMPTY");
            } 
            else 
            {
                writer.Write("(");
                for (int i = 0; i < multiLineString.Collection.Count; i++) 
                {
                    if (i > 0) 
                    {
                        writer.Write(", ");
                    }
                    // Each member brings its own parentheses, so the output is nested, as in '((0
                    // 0, 1 1), (2 2, 3 3))'.
                    AppendLineStringText(multiLineString[i], writer);
                }
                writer.Write(")");
            }
        }

        private static void AppendMultiPolygonText(AbstractGeometryCollection<Polygon> multiPolygon, StringWriter writer) 
        {
            if (multiPolygon == null || multiPolygon.IsEmpty()) 
            {
                writer.Write("EMPTY");
            } 
            else 
            {
                writer.Write("(");
                for (int i = 0; i < multiPolygon.Collection.Count; i++) 
                {
                    if (i > 0) 
                    {
                        writer.Write(", ");
                    }
                    // Each polygon adds its own '(' around its rings, which gives the triple
                    // parentheses of a MULTIPOLYGON body.
                    AppendPolygonText(multiPolygon[i], writer);
                }
                writer.Write(")");
            }
        }

        private static void AppendGeometryCollectionText(AbstractGeometryCollection<Geometry> geometryCollection, StringWriter writer) 
        {
            if (geometryCollection == null || geometryCollection.IsEmpty()) 
            {
                writer.Write("EMPTY");
            } 
            else 
            {
                writer.Write("(");
                for (int i = 0; i < geometryCollection.Collection.Count; i++) 
                {
                    if (i > 0) 
                    {
                        writer.Write(", ");
                    }
                    // Members are written with their own keyword by recursing into the dispatcher,
                    // the counterpart of ReadGeometryCollectionText.
                    AppendGeometryTaggedText(geometryCollection[i], writer);
                }
                writer.Write(")");
            }
        }
	}
}
