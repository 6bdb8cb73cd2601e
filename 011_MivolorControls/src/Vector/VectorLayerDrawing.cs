/*
 * Draws map vector geometries, symbols and labels onto a GDI+ Graphics. The constructor opens an
 * outer container that applies the printing scale factor when DPI differs from screen DPI. In
 * Discrete view, or when OrthoZoom is below 18, it also opens a nested scene-to-screen container,
 * and every draw method checks that container to choose its coordinate conversion. Labels are
 * queued rather than drawn at once, so the expected order is DrawGeometry calls, then
 * DrawDelayedTexts, then Release.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Utils;
using Point = Mivolor.Controls.Geometries.Point;


namespace Mivolor.Controls.Vector
{
    internal class VectorLayerDrawing
    {
        readonly MapMode mapMode;
        readonly Graphics graphics;
        /// <summary>
        /// Opened first in the constructor and ended only by Release, so ending it restores the
        /// Graphics state from before printing scaling.
        /// </summary>
        GraphicsContainer printingScaleFactorGraphicsContainer;
        /// <summary>
        /// Non-null only while the scene-to-screen transform is active; each draw method tests it
        /// to pick scene or screen conversion, and DrawDelayedTexts ends it and sets it to null.
        /// </summary>
        GraphicsContainer geometriesGraphicsContainer;
        /// <summary>
        /// Scene-to-screen factor, or 1 for screen coordinates; pen widths and symbol sizes are
        /// divided by it to keep their on-screen size, e.g. scale 4 turns a 2-unit pen into 0.5,
        /// which the transform draws as 2 again.
        /// </summary>
        float scale;
        /// <summary>
        /// Rectangles of labels already drawn; nothing clears it, so collisions are checked across
        /// every DrawDelayedTexts pass of this instance.
        /// </summary>
        private List<RectangleF> _rectangleTextCollisions = new List<RectangleF>();
        /// <summary>
        /// Labels queued by DelayText and emptied at the end of each DrawDelayedTexts pass.
        /// </summary>
        private List<TextObject> _delayedTextObjects = new List<TextObject>();

        public VectorLayerDrawing(MapMode mapMode, Graphics g)
        {
            this.mapMode = mapMode;
            graphics = g;
            // Begun before ScaleTransform so that ending this container also removes the printing
            // scale.
            printingScaleFactorGraphicsContainer = g.BeginContainer();
            if (mapMode.DPI != MapMode.SCREEN_DPI)
                g.ScaleTransform(mapMode.PrintingScaleFactor, mapMode.PrintingScaleFactor);
            // In Discrete view, or Mosaic below OrthoZoom 18, geometries are drawn through a
            // scene-to-screen transform on the Graphics. Otherwise points are converted to screen
            // coordinates directly and scale stays 1.
            if (this.mapMode.View == ViewType.Discrete || this.mapMode.OrthoZoom < 18)
            {
                // Begun after the printing scale, so the scene transform is applied on top of it.
                geometriesGraphicsContainer = g.BeginContainer();
                scale = mapMode.TransformGraphicsFromSceneToScreen(g);
            }
            else
            {
                geometriesGraphicsContainer = null;
                scale = 1f;
            }
        }

        /// <summary>
        /// Ending the geometry container first means queued labels are placed with screen
        /// conversion and scale 1, after all shapes are drawn. Labels are drawn in queue order, so
        /// a label queued earlier wins any overlap with a later one.
        /// </summary>
        public void DrawDelayedTexts()
        {
            if (geometriesGraphicsContainer != null)
            {
                graphics.EndContainer(geometriesGraphicsContainer);
                geometriesGraphicsContainer = null;
                scale = 1f;
            }
            foreach (TextObject textObject in _delayedTextObjects)
            {
                DrawText(textObject.text, textObject.point, textObject.rotation, textObject.textStyle, textObject.formatFlags);
            }
            _delayedTextObjects.Clear();
        }

        /// <summary>
        /// Ends the outer container from the constructor.
        /// </summary>
        public void Release()
        {
            graphics.EndContainer(printingScaleFactorGraphicsContainer);
        }

        /// <summary>
        /// Holds the arguments of one DelayText call until DrawDelayedTexts passes them to
        /// DrawText.
        /// </summary>
        private class TextObject
        {
            public readonly string text;
            public readonly Point point;
            public readonly float rotation;
            public readonly TextStyle textStyle;
            public readonly TextFormatFlags formatFlags;

            public TextObject(string text, Point point, float rotation, TextStyle textStyle, TextFormatFlags formatFlags)
            {
                this.text = text;
                this.point = point;
                this.rotation = rotation;
                this.textStyle = textStyle;
                this.formatFlags = formatFlags;
            }
        }

        /// <summary>
        /// Dispatches on runtime type. GeographicText is tested before Point because
        /// DrawGeographicText passes it where a Point is expected, so it would otherwise be drawn
        /// as a symbol. Points and point collections bypass the tiny-geometry check. Collections
        /// recurse with the same styles and text, so each member queues its own copy of the label.
        /// A type matching no branch draws nothing.
        /// </summary>
        public void DrawGeometry(Geometry geometry, string text, float rotationAngle, List<Brush> brushes, List<Pen> linePens, List<Pen> polygonPens, List<Symbol> symbols, TextStyle textstyle)
        {
            if (geometry is GeographicText)
            {
                DrawGeographicText(geometry as GeographicText, textstyle);
            }
            else if (geometry is Point)
            {
                DrawSymbol(geometry as Point, symbols, text, textstyle, rotationAngle);
            }
            else if (geometry is AbstractGeometryCollection<Point>)
            {
                foreach (Geometry geom in (geometry as AbstractGeometryCollection<Point>).Collection)
                    DrawGeometry(geom, text, rotationAngle, brushes, linePens, polygonPens, symbols, textstyle);
            }
            else if (!DrawTinyGeometry(geometry, linePens, text, textstyle, rotationAngle))
            {
                if (geometry is LineString)
                {
                    DrawLineString(geometry as LineString, linePens, text, textstyle, rotationAngle);
                }
                else if (geometry is Polygon)
                {
                    DrawPolygon(geometry as Polygon, brushes, polygonPens, text, textstyle, rotationAngle);
                }
                else if (geometry is AbstractGeometryCollection<LineString>)
                {
                    foreach (Geometry geom in (geometry as AbstractGeometryCollection<LineString>).Collection)
                        DrawGeometry(geom, text, rotationAngle, brushes, linePens, polygonPens, symbols, textstyle);
                }
                else if (geometry is AbstractGeometryCollection<Polygon>)
                {
                    foreach (Geometry geom in (geometry as AbstractGeometryCollection<Polygon>).Collection)
                        DrawGeometry(geom, text, rotationAngle, brushes, linePens, polygonPens, symbols, textstyle);
                }
                else if (geometry is AbstractGeometryCollection<Geometry>)
                {
                    foreach (Geometry geom in (geometry as AbstractGeometryCollection<Geometry>).Collection)
                        DrawGeometry(geom, text, rotationAngle, brushes, linePens, polygonPens, symbols, textstyle);
                }
            }
        }

        /// <summary>
        /// Clones so the caller's pen keeps its width; with scale 1 the same pen is returned
        /// unchanged.
        /// </summary>
        private Pen ScalePen(Pen pen)
        {
            if (scale == 1) return pen;
            Pen scaledPen = (Pen)pen.Clone();
            scaledPen.Width /= scale;
            return scaledPen;
        }

        /// <summary>
        /// Returns true only when it has drawn the geometry itself, which tells DrawGeometry to
        /// skip normal drawing.
        /// </summary>
        private bool DrawTinyGeometry(Geometry geometry, List<Pen> pens, string text, TextStyle textStyle, float rotationAngle)
        {
            // Only Mosaic view collapses tiny shapes. Both corners are truncated to int, so
            // any extent under one pixel counts as tiny.
            if (mapMode.View == ViewType.Mosaic)
            {
                XY pp0 = mapMode.TransformFromPixelPointToScreen(new Point(geometry.Bounds.Top, geometry.Bounds.Left));
                XY pp1 = mapMode.TransformFromPixelPointToScreen(new Point(geometry.Bounds.Bottom, geometry.Bounds.Right));
                // Truncation example: corners at 10.2 and 10.9 both become 10, so a shape narrower
                // than a pixel collapses to a point.
                if ((int)pp0.X == (int)pp1.X && (int)pp0.Y == (int)pp1.Y)
                {
                    Point point = new Point(geometry.Bounds.Left, geometry.Bounds.Top);
                    DrawPoint(point, pens, text, textStyle, rotationAngle);
                    return true;
                }
            }
            return false;
        }

        private void DrawLineString(LineString line, List<Pen> pens, string text, TextStyle textStyle, float rotationAngle)
        {
            // A null line or one with fewer than two vertices draws nothing and queues no label.
            if (line == null || line.Vertices.Count < 2) return;
            GraphicsPath gp = new GraphicsPath();
            PointF[] pp;
            if (geometriesGraphicsContainer != null)
                pp = mapMode.TransformFromPixelPointToGraphicsScene(line.Vertices);
            else
                pp = mapMode.TransformFromPixelPointToScreen(line.Vertices);
            gp.AddLines(pp);
            foreach (Pen pen in pens)
            {
                if (pen != null)
                    graphics.DrawPath(ScalePen(pen), gp);
            }
            if (text != null && text.Length > 0)
            {
                // The label anchor is computed from the source vertices; conversion to drawing
                // coordinates happens later in DrawText.
                Point labelPoint = GeometryUtils.GetPolylineCenter(line.Vertices, mapMode.View == ViewType.Discrete);
                if (labelPoint == null)
                    labelPoint = GeometryUtils.GetCentroidOfPolygon(line.Vertices, mapMode.View == ViewType.Discrete);
                DelayText(text, labelPoint, rotationAngle, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
            }
        }

        private void DrawPolygon(Polygon polygon, List<Brush> brushes, List<Pen> pens, string text, TextStyle textStyle, float rotationAngle)
        {
            // Degenerate rings of zero or one vertex are skipped together with their label.
            if (polygon.ExteriorRing == null || polygon.ExteriorRing.Vertices.Count < 2) return;
            GraphicsPath gp = new GraphicsPath();
            // With exactly two vertices the polygon is stroked as an open line and never filled.
            if (polygon.ExteriorRing.Vertices.Count == 2)
            {   // linear polygon
                if (geometriesGraphicsContainer != null)
                    gp.AddLines(mapMode.TransformFromPixelPointToGraphicsScene(polygon.ExteriorRing.Vertices));
                else
                    gp.AddLines(mapMode.TransformFromPixelPointToScreen(polygon.ExteriorRing.Vertices));
                foreach (Pen pen in pens)
                {
                    if (pen != null)
                        graphics.DrawPath(ScalePen(pen), gp);
                }
            }
            else if (polygon.ExteriorRing.Vertices.Count > 2)
            {
                if (geometriesGraphicsContainer != null)
                {
                    PointF[] p = mapMode.TransformFromPixelPointToGraphicsScene(polygon.ExteriorRing.Vertices);
                    gp.AddPolygon(p);
                }
                else
                    gp.AddPolygon(mapMode.TransformFromPixelPointToScreen(polygon.ExteriorRing.Vertices));
                // Interior rings go into the same path; with GraphicsPath's default alternate fill
                // mode they are left unfilled as holes.
                foreach (LinearRing interiorRing in polygon.InteriorRings)
                {
                    if (geometriesGraphicsContainer != null)
                        gp.AddPolygon(mapMode.TransformFromPixelPointToGraphicsScene(interiorRing.Vertices));
                    else
                        gp.AddPolygon(mapMode.TransformFromPixelPointToScreen(interiorRing.Vertices));
                }
                foreach (Brush brush in brushes)
                {
                    // Null brushes and the shared Brushes.Transparent instance are skipped, so no
                    // fill call is made for them.
                    if (brush != null && brush != Brushes.Transparent)
                        graphics.FillPath(brush, gp);
                }
                foreach (Pen pen in pens)
                {
                    if (pen != null)
                        graphics.DrawPath(ScalePen(pen), gp);
                }
            }
            // The label is anchored at the exterior ring's centroid, independent of any holes.
            if (text != null && text.Length > 0)
            {
                Point point = null;
                if (point == null)
                    point = GeometryUtils.GetCentroidOfPolygon(polygon.ExteriorRing.Vertices, mapMode.View == ViewType.Discrete);
                DelayText(text, point, rotationAngle, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
            }
        }

        private void DrawPoint(Point point, List<Pen> pens, string text, TextStyle textStyle, float rotationAngle)
        {
            if (point == null) return;
            PointF screenPoint;
            if (geometriesGraphicsContainer != null)
                screenPoint = mapMode.TransformFromPixelPointToGraphicsScene(point);
            else
                screenPoint = mapMode.TransformFromPixelPointToScreenAsPointF(point);
            foreach (Pen pen in pens)
            {
                if (pen != null)
                    graphics.DrawLine(ScalePen(pen), screenPoint, screenPoint);
            }
            if (text != null && text.Length > 0)
                DelayText(text, point, rotationAngle, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }

        /// <summary>
        /// Draws each symbol's bitmap centred on the converted point, then queues the label at the
        /// unconverted point.
        /// </summary>
        private void DrawSymbol(Point point, List<Symbol> symbols, string text, TextStyle textStyle, float rotationAngle)
        {
            if (point == null) return;
            PointF pp;
            // Chooses coordinates by the geometry container, like the other Draw methods.
            if (geometriesGraphicsContainer != null)
                pp = mapMode.TransformFromPixelPointToGraphicsScene(point);
            else
                pp = mapMode.TransformFromPixelPointToScreenAsPointF(point);
            foreach (Symbol symbol in symbols)
            {
                if (symbol != null)
                {
                    Bitmap bitmap = symbol.GetBitmap();
                    // Divides by scale so that under the scene transform the bitmap keeps its
                    // on-screen size.
                    float symbolScale = symbol.Scale / scale;
                    System.Drawing.Point symbolOffset = symbol.Offset;
                    float width = bitmap.Width * symbolScale;
                    float height = bitmap.Height * symbolScale;
                    // Example: a 32x16 bitmap with Scale 1 and scale 2 becomes 16x8 and is drawn
                    // from pp.X-8, pp.Y-4 plus the offset.
                    graphics.DrawImage(bitmap, 
                        pp.X - width / 2.0f + symbolOffset.X, 
                        pp.Y - height / 2.0f + symbolOffset.Y, 
                        width, height);
                }
            }
            if (text != null && text.Length > 0)
                DelayText(text, point, rotationAngle, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }

        private void DrawGeographicText(GeographicText gtext, TextStyle textStyle)
        {
            // Applies the same checks DrawText makes, so labels that DrawText would skip are never
            // queued.
            if (gtext == null || gtext.Text == null || gtext.Text.Length == 0 || textStyle == null || textStyle.Font == null || textStyle.FontColor == null) return;
            DelayText(gtext.Text, gtext, gtext.Rotation, textStyle, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }

        /// <summary>
        /// Returns true if the rectangle overlaps any recorded one; otherwise records it and
        /// returns false, so the first label to claim an area keeps it.
        /// </summary>
        bool TextCollision(RectangleF p_Rectangle)
        {
            foreach (RectangleF l_Rectangle in _rectangleTextCollisions)
            {
                if (l_Rectangle.IntersectsWith(p_Rectangle))
                {
                    return true;
                }
            }
            _rectangleTextCollisions.Add(p_Rectangle);
            return false;
        }

        private void DelayText(string text, Point pp, float rotation, TextStyle textStyle, TextFormatFlags formatFlags)
        {
            _delayedTextObjects.Add(new TextObject(text, pp, rotation, textStyle, formatFlags));
        }

        /// <summary>
        /// Converts the anchor to drawing coordinates, measures the text, and centres it according
        /// to the flags. It draws only when the bounding rectangle does not overlap an earlier
        /// label. The halo pen is drawn before the solid fill so the fill sits on top.
        /// </summary>
        private void DrawText(string text, Point point, float rotation, TextStyle textStyle, TextFormatFlags formatFlags)
        {
            try
            {
                if (text == null || text.Length == 0 || textStyle == null || textStyle.Font == null || textStyle.FontColor == null) return;
                GraphicsPath gp = new GraphicsPath();
                PointF screenPoint;
                if (geometriesGraphicsContainer != null)
                    screenPoint = mapMode.TransformFromPixelPointToGraphicsScene(point);
                else
                    screenPoint = mapMode.TransformFromPixelPointToScreenAsPointF(point);
                SizeF textSize = graphics.MeasureString(text, textStyle.Font);
                // The measured size goes through UnapplyPrintingScaleFactor before it is used for
                // centring and for the collision rectangle.
                textSize = mapMode.UnapplyPrintingScaleFactor(textSize);
                // Centring example: a 40x10 text at (100,50) gets the rectangle (80,45,40,10).
                if ((formatFlags & TextFormatFlags.HorizontalCenter) != 0)
                    screenPoint.X -= textSize.Width / 2f;
                if ((formatFlags & TextFormatFlags.VerticalCenter) != 0)
                    screenPoint.Y -= textSize.Height / 2f;
                RectangleF currentTextRectangle = new RectangleF(
                    screenPoint.X,
                    screenPoint.Y,
                    textSize.Width,
                    textSize.Height);


                // Collisions use the unrotated rectangle, even for rotated labels.
                if (!TextCollision(currentTextRectangle))
                {
                    // NaN rotation is treated as no rotation.
                    if (rotation != 0f && !float.IsNaN(rotation))
                    {
                        // Moves the origin to the rectangle centre before rotating; the path
                        // starts at -width/2, 0, so the text's top edge runs through that centre.
                        graphics.TranslateTransform(screenPoint.X + textSize.Width / 2f, screenPoint.Y + textSize.Height / 2f);
                        graphics.RotateTransform(rotation);
                        gp.AddString(text, textStyle.Font.FontFamily, (int)textStyle.Font.Style, textStyle.Font.Size, new PointF(-textSize.Width / 2f, 0), null);
                        if (textStyle.HaloPen != null) graphics.DrawPath(textStyle.HaloPen, gp);
                        graphics.FillPath(new SolidBrush(textStyle.FontColor), gp);
                        // The rotation and translation are undone in reverse order, so later
                        // labels see the original transform.
                        graphics.RotateTransform(-rotation);
                        graphics.TranslateTransform(-screenPoint.X - textSize.Width / 2f, -screenPoint.Y - textSize.Height / 2f);
                    }
                    else
                    {
                        gp.AddString(text, textStyle.Font.FontFamily, (int)textStyle.Font.Style, textStyle.Font.Size, screenPoint, null);
                        if (textStyle.HaloPen != null) graphics.DrawPath(textStyle.HaloPen, gp);
                        graphics.FillPath(new SolidBrush(textStyle.FontColor), gp);
                    }
                }
            }
            catch (Exception e)
            {
                // A failure is logged as a trace warning instead of thrown, so the
                // DrawDelayedTexts loop goes on with the remaining labels.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_WARN, e.ToString());
            }
        }
    }
}
