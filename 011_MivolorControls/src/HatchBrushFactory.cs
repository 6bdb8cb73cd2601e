/*
 * Builds WPF DrawingBrush tiles that redraw the GDI+ hatch styles of
 * System.Drawing.Drawing2D.HatchStyle in the given WPF colours. GetHatchBrush picks a tile size, a
 * primitive and a set of shapes for the style, drawn on an integer grid with GetLine, GetPoint and
 * GetRect, and for a few styles it swaps the two colours with InvertColors. It then stacks an
 * optional red layer, an opaque background square and the foreground marks into one DrawingGroup,
 * and sets the brush to repeat that square in absolute units. The switch must run before any brush
 * is made, because the swap changes the colour locals those brushes read.
 */
using System.Windows;

using System.Windows.Media;

using System.Windows.Media.Animation;

namespace Mivolor.Controls {
    /// <summary>
    /// Handy class for creating hatch brushes, with logic mimicking Winforms.
    /// </summary>
    internal class HatchBrushFactory {
        /// <summary>
        /// Primitive types used in the brushes (either rectangles or lines)
        /// </summary>
        private enum HatchType { Rectangle = 1, Line = 2 };

        /// <summary>
        /// Creates a WPF drawing brush of the style provided in the desired colours.
        /// </summary>
        /// <param name="style"></param>
        /// <param name="forecolor"></param>
        /// <param name="backgroundcolor"></param>
        /// <returns></returns>
        internal static DrawingBrush GetHatchBrush(System.Drawing.Drawing2D.HatchStyle style, System.Windows.Media.Color forecolor, System.Windows.Media.Color backgroundcolor) {
            // The returned brush is frozen before it is handed back, so callers cannot change it
            // after this method returns.
            DrawingBrush drawingbrush = new DrawingBrush();

            //set up the geometrygroup with the content of the hatch drawing.
            GeometryGroup geometrygroup = new GeometryGroup();
            // Second group for extra marks. When it has children it is drawn with a red pen or
            // brush, and it is drawn before the background rectangle, so the opaque background
            // covers it. Its geometry still counts toward the bounds of the drawing.
            GeometryGroup geometrygroup2 = new GeometryGroup();

            // Tile size in hatch units. Styles with no case below keep 0 by 0 and an empty group,
            // so the background rectangle and the viewport are both empty.
            int tilewidth = 0;
            int tileheight = 0;
            // Line is the default primitive. Only the checkerboards and SolidDiamond set
            // Rectangle, which fills the shapes instead of stroking them.
            HatchType primitive = HatchType.Line;
            // This flag is cleared only by DiagonalCross. While it stays true, the group gets
            // Aliased edge mode further down.
            bool usealiasededges = true;
            // Each case sets the tile size, adds shapes to one or both groups and names the
            // primitive. Coordinates are cells on a grid that starts at (0,0) in the top-left of
            // the tile and grows right and down. A mark at the last column or row reaches the tile
            // edge, so it meets the first column or row of the next tile.
            switch (style) {
                #region Gdiplus Defined Hatch styles
                // One line along the top row of an 8 by 8 tile. When the tiles repeat, the filled
                // area gets a horizontal line every 8 units down.
                case System.Drawing.Drawing2D.HatchStyle.Horizontal:
                    tilewidth = 8;
                    tileheight = 8;
                    // GetLine makes the end point inclusive, so this runs from 0 to 8 and covers
                    // the full 8-unit width of the tile.
                    geometrygroup.Children.Add(GetLine(0, 0, 7, 0));
                    // Line is already the default. Most cases set it anyway, so each case states
                    // its own primitive.
                    primitive = HatchType.Line;
                    break;
                // This is Horizontal turned on its side. After widening, the single line runs down
                // the left edge from (0,0) to (0,8).
                case System.Drawing.Drawing2D.HatchStyle.Vertical:
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetLine(0, 0, 0, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.ForwardDiagonal:
                    // The 16 by 16 tile holds two stripes, y = x + 4 and y = x - 4, and the
                    // wrapped pieces y = x + 12 and y = x - 12. Along any row this puts the
                    // stripes 8 units apart.
                    tilewidth = 16;
                    tileheight = 16;
                    // These four segments make one 45-degree stripe family that wraps across the
                    // 16 by 16 tile edges, so neighbouring tiles join up. For example,
                    // (0,4)-(11,15) becomes (0,4)-(12,16) after the end point is widened.
                    geometrygroup.Children.Add(GetLine(0, 12, 3, 15));
                    // After widening this runs from (0,4) to (12,16). Its end, (12,16), is (12,0)
                    // of the tile below, which is where the (12,0)-(15,3) piece starts.
                    geometrygroup.Children.Add(GetLine(0, 4, 11, 15));
                    // After widening this runs from (4,0) to (16,12). The (0,12)-(3,15) piece ends
                    // at (4,16), which is (4,0) of the tile below, so the two join.
                    geometrygroup.Children.Add(GetLine(4, 0, 15, 11));
                    geometrygroup.Children.Add(GetLine(12, 0, 15, 3));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.BackwardDiagonal:
                    tilewidth = 16;
                    tileheight = 16;
                    // These are the same four segments as ForwardDiagonal, so both styles have the
                    // same 8-unit stripe spacing.
                    geometrygroup.Children.Add(GetLine(0, 12, 3, 15));
                    geometrygroup.Children.Add(GetLine(0, 4, 11, 15));
                    geometrygroup.Children.Add(GetLine(4, 0, 15, 11));
                    geometrygroup.Children.Add(GetLine(12, 0, 15, 3));
                    // This uses the same stripes as ForwardDiagonal, turned 90 degrees about the
                    // tile centre (8,8). That reverses their direction and keeps them inside the
                    // 16 by 16 tile.
                    geometrygroup.Transform = new RotateTransform(90, 8, 8);
                    primitive = HatchType.Line;
                    break;
                // Horizontal and Vertical together. Both lines start at (0,0), so the repeated
                // tiles form an 8-unit grid and each grid corner is shared.
                case System.Drawing.Drawing2D.HatchStyle.Cross:
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetLine(0, 0, 7, 0));
                    geometrygroup.Children.Add(GetLine(0, 0, 0, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DiagonalCross:
                    tilewidth = 7;
                    tileheight = 7;
                    // A 5 by 5 square at (1,1), turned 45 degrees about (3,3), makes a stroked
                    // diamond in a 7 by 7 tile. Its corners reach the tile edges, so the diamonds
                    // join into a cross pattern.
                    geometrygroup.Children.Add(GetRect(1, 1, 5, 5));
                    geometrygroup.Transform = new RotateTransform(45, 3, 3);
                    primitive = HatchType.Line;
                    // The rotated outline does not fall on whole pixels, so this case leaves the
                    // edge mode at its default.
                    usealiasededges = false;
                    break;
                // Two marks in the 64 cells of an 8 by 8 tile. (0,4) and (4,0) differ by half a
                // tile on both axes, so the dots are staggered and not stacked in one column.
                case System.Drawing.Drawing2D.HatchStyle.Percent05:

                    tilewidth = 8;
                    tileheight = 8;
                    // Each GetPoint is a one-unit diagonal stroke that stands in for a single
                    // pixel.
                    geometrygroup.Children.Add(GetPoint(0, 4));
                    geometrygroup.Children.Add(GetPoint(4, 0));
                    primitive = HatchType.Line;
                    break;
                // Four marks in 64 cells. Column 0 is marked in rows 2 and 6 and column 4 in rows
                // 0 and 4, so each marked column has a dot every 4 rows and the two columns are
                // offset by 2 rows.
                case System.Drawing.Drawing2D.HatchStyle.Percent10:
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    geometrygroup.Children.Add(GetPoint(4, 0));
                    geometrygroup.Children.Add(GetPoint(0, 6));
                    geometrygroup.Children.Add(GetPoint(4, 4));
                    primitive = HatchType.Line;
                    break;
                // Two of the 16 cells in a 4 by 4 tile are marked, (0,0) and (2,2), on the main
                // diagonal.
                case System.Drawing.Drawing2D.HatchStyle.Percent20:
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    primitive = HatchType.Line;
                    break;
                // Four of 16 cells. Column 0 is marked in rows 0 and 2 and column 2 in rows 1 and
                // 3, so each row of dots is shifted 2 columns from the row above.
                case System.Drawing.Drawing2D.HatchStyle.Percent25:
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    geometrygroup.Children.Add(GetPoint(2, 1));
                    geometrygroup.Children.Add(GetPoint(2, 3));
                    primitive = HatchType.Line;
                    break;

                // Six of 16 cells: the whole diagonal from (0,0) to (3,3), plus (2,0) and (0,2).
                case System.Drawing.Drawing2D.HatchStyle.Percent30:
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(1, 1));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(3, 3));
                    geometrygroup.Children.Add(GetPoint(2, 0));
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    primitive = HatchType.Line;
                    break;

                // 30 of the 64 cells are marked. Even rows mark even columns, and odd rows mark
                // odd columns. Rows 1 and 5 have three marks and every other row has four.
                case System.Drawing.Drawing2D.HatchStyle.Percent40:
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(2, 0));
                    geometrygroup.Children.Add(GetPoint(4, 0));
                    geometrygroup.Children.Add(GetPoint(6, 0));
                    geometrygroup.Children.Add(GetPoint(3, 1));
                    geometrygroup.Children.Add(GetPoint(5, 1));
                    geometrygroup.Children.Add(GetPoint(7, 1));
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(4, 2));
                    geometrygroup.Children.Add(GetPoint(6, 2));
                    geometrygroup.Children.Add(GetPoint(1, 3));
                    geometrygroup.Children.Add(GetPoint(3, 3));
                    geometrygroup.Children.Add(GetPoint(5, 3));
                    geometrygroup.Children.Add(GetPoint(7, 3));
                    geometrygroup.Children.Add(GetPoint(0, 4));
                    geometrygroup.Children.Add(GetPoint(2, 4));
                    geometrygroup.Children.Add(GetPoint(4, 4));
                    geometrygroup.Children.Add(GetPoint(6, 4));
                    geometrygroup.Children.Add(GetPoint(1, 5));
                    geometrygroup.Children.Add(GetPoint(3, 5));
                    geometrygroup.Children.Add(GetPoint(7, 5));
                    geometrygroup.Children.Add(GetPoint(0, 6));
                    geometrygroup.Children.Add(GetPoint(2, 6));
                    geometrygroup.Children.Add(GetPoint(4, 6));
                    geometrygroup.Children.Add(GetPoint(6, 6));
                    geometrygroup.Children.Add(GetPoint(1, 7));
                    geometrygroup.Children.Add(GetPoint(3, 7));
                    geometrygroup.Children.Add(GetPoint(5, 7));
                    geometrygroup.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;

                // The smallest tile, 2 by 2, with both diagonal cells marked. It repeats as a
                // one-unit checkerboard of marks.
                case System.Drawing.Drawing2D.HatchStyle.Percent50:
                    tilewidth = 2;
                    tileheight = 2;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(1, 1));
                    primitive = HatchType.Line;
                    break;
                // Ten of the 16 cells in a 4 by 4 tile are marked.
                case System.Drawing.Drawing2D.HatchStyle.Percent60:
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(2, 0));
                    geometrygroup.Children.Add(GetPoint(3, 0));
                    geometrygroup.Children.Add(GetPoint(1, 1));
                    geometrygroup.Children.Add(GetPoint(3, 1));
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    geometrygroup.Children.Add(GetPoint(1, 2));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(1, 3));
                    geometrygroup.Children.Add(GetPoint(3, 3));
                    primitive = HatchType.Line;
                    break;
                // Twelve of the 16 cells are marked. This is more than Percent60 and leaves four
                // cells in the background colour.
                case System.Drawing.Drawing2D.HatchStyle.Percent70:
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(1, 0));
                    geometrygroup.Children.Add(GetPoint(2, 0));
                    geometrygroup.Children.Add(GetPoint(3, 0));
                    geometrygroup.Children.Add(GetPoint(0, 1));
                    geometrygroup.Children.Add(GetPoint(1, 1));
                    geometrygroup.Children.Add(GetPoint(3, 1));
                    geometrygroup.Children.Add(GetPoint(1, 2));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(3, 2));
                    geometrygroup.Children.Add(GetPoint(0, 3));
                    geometrygroup.Children.Add(GetPoint(1, 3));
                    geometrygroup.Children.Add(GetPoint(3, 3));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Percent75:
                    // Only two of 16 cells are listed, (2,0) and (0,2). After the swap below,
                    // those two show the caller's background colour and the other 14 show its
                    // foreground colour.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(2, 0));
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    // The colours are swapped for this and the next sparse patterns. The few
                    // points are drawn in the background colour on a field of the foreground
                    // colour, which gives the high-coverage percentage. The swap must happen
                    // before the brushes are built below the switch.
                    InvertColors(ref forecolor, ref backgroundcolor);
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Percent80:
                    // Four marks. Column 3 is marked in rows 0 and 4 and column 7 in rows 2 and 6.
                    // The (7,6) mark runs to (8,7), the tile's bottom-right corner.
                    tilewidth = 8;
                    // This tile is 8 wide but only 7 high.
                    tileheight = 7;
                    geometrygroup.Children.Add(GetPoint(3, 0));
                    geometrygroup.Children.Add(GetPoint(3, 4));
                    geometrygroup.Children.Add(GetPoint(7, 2));
                    geometrygroup.Children.Add(GetPoint(7, 6));
                    // The colours are swapped, as for Percent75.
                    InvertColors(ref forecolor, ref backgroundcolor);
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Percent90:
                    // Two of 64 cells are listed. After the swap, they are the only cells left in
                    // the caller's background colour.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 5));
                    geometrygroup.Children.Add(GetPoint(4, 1));
                    // The colours are swapped, as for Percent75.
                    InvertColors(ref forecolor, ref backgroundcolor);
                    primitive = HatchType.Line;
                    break;

                case System.Drawing.Drawing2D.HatchStyle.LightDownwardDiagonal:
                    // The marks (0,0) to (3,3) run down to the right, and each one ends where the
                    // next begins. For example, (1,1)-(2,2) meets (2,2)-(3,3). The last mark ends
                    // at (4,4), which is (0,0) of the next tile along the diagonal.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(1, 1));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(3, 3));
                    primitive = HatchType.Line;
                    break;

                case System.Drawing.Drawing2D.HatchStyle.LightUpwardDiagonal:
                    // The cells step up to the right, (0,3) to (3,0). Each GetPoint stroke still
                    // slants down to the right, so the marks touch only at their corners and do
                    // not form one line.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(0, 3));
                    geometrygroup.Children.Add(GetPoint(1, 2));
                    geometrygroup.Children.Add(GetPoint(2, 1));
                    geometrygroup.Children.Add(GetPoint(3, 0));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DarkDownwardDiagonal:
                    // Eight marks. The main diagonal (0,0) to (3,3) is one of them. A second
                    // diagonal one column to the right is (1,0), (2,1) and (3,2), and (0,3)
                    // continues it across the left tile edge, since (3,2) would be followed by
                    // (4,3).
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(0, 3));
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(1, 1));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(3, 3));
                    geometrygroup.Children.Add(GetPoint(1, 0));
                    geometrygroup.Children.Add(GetPoint(2, 1));
                    geometrygroup.Children.Add(GetPoint(3, 2));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DarkUpwardDiagonal:
                    // The marked cells are those whose x + y is 0 or 4, and those whose x + y is 1
                    // or 5. These are two neighbouring upward diagonals that wrap across the 4 by
                    // 4 tile.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(0, 1));
                    geometrygroup.Children.Add(GetPoint(1, 0));
                    geometrygroup.Children.Add(GetPoint(1, 3));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(3, 1));
                    geometrygroup.Children.Add(GetPoint(2, 3));
                    geometrygroup.Children.Add(GetPoint(3, 2));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.WideDownwardDiagonal:
                    tilewidth = 8;
                    tileheight = 8;
                    // Each row covers three cells and moves one column right from the row above.
                    // Row 0 covers 3 to 5 (the line is widened to end at 6). Row 3 wraps as 6 to 7
                    // plus cell 0, and row 7 covers 2 to 4. Row 0 of the next tile then picks up
                    // at 3.
                    geometrygroup.Children.Add(GetLine(3, 0, 5, 0));
                    geometrygroup.Children.Add(GetLine(4, 1, 6, 1));
                    geometrygroup.Children.Add(GetLine(5, 2, 7, 2));
                    geometrygroup.Children.Add(GetPoint(0, 3));
                    geometrygroup.Children.Add(GetLine(6, 3, 7, 3));
                    geometrygroup.Children.Add(GetLine(0, 4, 1, 4));
                    geometrygroup.Children.Add(GetPoint(7, 4));
                    geometrygroup.Children.Add(GetLine(0, 5, 2, 5));
                    geometrygroup.Children.Add(GetLine(1, 6, 3, 6));
                    geometrygroup.Children.Add(GetLine(2, 7, 4, 7));
                    // This point goes into the second group, which is drawn under the background.
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.WideUpwardDiagonal:
                    tilewidth = 8;
                    tileheight = 8;
                    // A mirror of WideDownwardDiagonal. Each three-cell band moves one column left
                    // per row: 4 to 6 in row 0, 0 to 2 in row 4, and in rows 5 and 6 it wraps
                    // around the right edge at x = 7 and x = 6 to 7.
                    geometrygroup.Children.Add(GetLine(4, 0, 6, 0));
                    geometrygroup.Children.Add(GetLine(3, 1, 5, 1));
                    geometrygroup.Children.Add(GetLine(2, 2, 4, 2));
                    geometrygroup.Children.Add(GetLine(1, 3, 3, 3));
                    geometrygroup.Children.Add(GetLine(0, 4, 2, 4));
                    geometrygroup.Children.Add(GetLine(0, 5, 1, 5));
                    geometrygroup.Children.Add(GetPoint(7, 5));
                    geometrygroup.Children.Add(GetPoint(0, 6));
                    geometrygroup.Children.Add(GetLine(6, 6, 7, 6));
                    geometrygroup.Children.Add(GetLine(5, 7, 7, 7));
                    // This full-length diagonal goes into the second group. It runs from (0,0) to
                    // (8,8) once the end point is widened.
                    geometrygroup2.Children.Add(GetLine(0, 0, 7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.LightVertical:
                    // One vertical line in a 4 by 4 tile, from (0,0) to (0,4) after widening, so
                    // the lines are half the spacing of Vertical.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetLine(0, 0, 0, 3));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.LightHorizontal:
                    // One horizontal line every 4 units, from (0,0) to (4,0) after widening.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetLine(0, 0, 3, 0));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.NarrowVertical:
                    // In a 2 by 2 tile, (1,0)-(1,1) widens to (1,0)-(1,2). This gives a vertical
                    // line every 2 units, at x = 1, 3, 5 and so on.
                    tilewidth = 2;
                    tileheight = 2;
                    geometrygroup.Children.Add(GetLine(1, 0, 1, 1));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.NarrowHorizontal:
                    // The horizontal form of NarrowVertical: (0,1)-(2,1) after widening, one line
                    // every 2 units.
                    tilewidth = 2;
                    tileheight = 2;
                    geometrygroup.Children.Add(GetLine(0, 1, 1, 1));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DarkVertical:
                    // Two neighbouring vertical lines, at x = 0 and x = 1, in each 4-unit tile,
                    // followed by two blank columns.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetLine(0, 0, 0, 3));
                    geometrygroup.Children.Add(GetLine(1, 0, 1, 3));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DarkHorizontal:
                    // Two neighbouring horizontal lines, at rows 0 and 1, then two blank rows per
                    // 4-unit tile.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetLine(0, 0, 3, 0));
                    geometrygroup.Children.Add(GetLine(0, 1, 3, 1));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DashedDownwardDiagonal:
                    // Two dashes of four diagonal cells each, (0,2) to (3,5) and (4,2) to (7,5).
                    // Both cover rows 2 to 5, so rows 6, 7, 0 and 1 are left blank between the
                    // dash rows.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    geometrygroup.Children.Add(GetPoint(1, 3));
                    geometrygroup.Children.Add(GetPoint(2, 4));
                    geometrygroup.Children.Add(GetPoint(3, 5));
                    geometrygroup.Children.Add(GetPoint(4, 2));
                    geometrygroup.Children.Add(GetPoint(5, 3));
                    geometrygroup.Children.Add(GetPoint(6, 4));
                    geometrygroup.Children.Add(GetPoint(7, 5));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DashedUpwardDiagonal:
                    // Two upward dashes of four cells, (0,7) to (3,4) and (4,7) to (7,4). Both
                    // cover rows 4 to 7, and rows 0 to 3 stay blank.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 7));
                    geometrygroup.Children.Add(GetPoint(1, 6));
                    geometrygroup.Children.Add(GetPoint(2, 5));
                    geometrygroup.Children.Add(GetPoint(3, 4));
                    geometrygroup.Children.Add(GetPoint(4, 7));
                    geometrygroup.Children.Add(GetPoint(5, 6));
                    geometrygroup.Children.Add(GetPoint(6, 5));
                    geometrygroup.Children.Add(GetPoint(7, 4));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DashedHorizontal:
                    // After widening the dashes are (4,0)-(8,0) and (0,4)-(4,4). Each is half a
                    // tile wide, and the second is half a tile down and left of the first, so the
                    // dashes alternate from row to row.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetLine(4, 0, 7, 0));
                    geometrygroup.Children.Add(GetLine(0, 4, 3, 4));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DashedVertical:
                    // (0,6)-(0,8) and the next tile's (0,0)-(0,2) meet at the tile edge and make
                    // one 4-unit dash from y = 6 to y = 10. (4,2)-(4,6) is the offset dash in the
                    // middle column.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetLine(0, 0, 0, 1));
                    geometrygroup.Children.Add(GetLine(0, 6, 0, 7));
                    geometrygroup.Children.Add(GetLine(4, 2, 4, 5));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.SmallConfetti:
                    // Eight marks, one in each row and one in each column. Rows 0 to 7 use columns
                    // 0, 4, 1, 6, 3, 7, 2 and 5.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(4, 1));
                    geometrygroup.Children.Add(GetPoint(1, 2));
                    geometrygroup.Children.Add(GetPoint(6, 3));
                    geometrygroup.Children.Add(GetPoint(3, 4));
                    geometrygroup.Children.Add(GetPoint(7, 5));
                    geometrygroup.Children.Add(GetPoint(2, 6));
                    geometrygroup.Children.Add(GetPoint(5, 7));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.LargeConfetti:
                    // Twelve short vertical dashes. Each GetLine(x, y, x, y + 1) widens to cover
                    // two cells, for example (0,1)-(0,3). Dashes in neighbouring columns, such as
                    // x = 0 and 1 at rows 6 to 7, sit side by side as 2 by 2 blobs.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetLine(0, 1, 0, 2));
                    geometrygroup.Children.Add(GetLine(0, 6, 0, 7));
                    geometrygroup.Children.Add(GetLine(1, 6, 1, 7));
                    geometrygroup.Children.Add(GetLine(2, 2, 2, 3));
                    geometrygroup.Children.Add(GetLine(3, 2, 3, 3));
                    geometrygroup.Children.Add(GetLine(3, 5, 3, 6));
                    geometrygroup.Children.Add(GetLine(4, 0, 4, 1));
                    geometrygroup.Children.Add(GetLine(4, 5, 4, 6));
                    geometrygroup.Children.Add(GetLine(5, 0, 5, 1));
                    geometrygroup.Children.Add(GetLine(6, 4, 6, 5));
                    geometrygroup.Children.Add(GetLine(7, 1, 7, 2));
                    geometrygroup.Children.Add(GetLine(7, 4, 7, 5));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.ZigZag:
                    // The marks go down from (0,0) to (2,2), run flat across (3,3) to (5,3), then
                    // climb from (5,2) to (7,0), which makes a V. The same V is repeated 4 rows
                    // lower, starting at (0,4).
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(1, 1));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetLine(3, 3, 4, 3));
                    geometrygroup.Children.Add(GetPoint(5, 2));
                    geometrygroup.Children.Add(GetPoint(6, 1));
                    geometrygroup.Children.Add(GetPoint(7, 0));
                    geometrygroup.Children.Add(GetPoint(0, 4));
                    geometrygroup.Children.Add(GetPoint(1, 5));
                    geometrygroup.Children.Add(GetPoint(2, 6));
                    geometrygroup.Children.Add(GetLine(3, 7, 4, 7));
                    geometrygroup.Children.Add(GetPoint(5, 6));
                    geometrygroup.Children.Add(GetPoint(6, 5));
                    geometrygroup.Children.Add(GetPoint(7, 4));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Wave:
                    tilewidth = 8;
                    tileheight = 8;
                    // The shape repeats every 4 rows. Rows 0 and 4 have marks at x = 2, 5 and 7.
                    // Rows 2 and 6 have a two-cell run at x = 0 to 1. Rows 4 and 8 have a run at x
                    // = 3 to 4.
                    geometrygroup.Children.Add(GetPoint(2, 0));
                    geometrygroup.Children.Add(GetPoint(5, 0));
                    geometrygroup.Children.Add(GetPoint(7, 0));
                    geometrygroup.Children.Add(GetLine(0, 2, 1, 2));
                    geometrygroup.Children.Add(GetLine(3, 4, 4, 4));
                    geometrygroup.Children.Add(GetPoint(2, 4));
                    geometrygroup.Children.Add(GetPoint(5, 4));
                    geometrygroup.Children.Add(GetPoint(7, 4));
                    geometrygroup.Children.Add(GetLine(0, 6, 1, 6));
                    // y = 8 lies on the lower tile edge, so the widened line ends at (5,9),
                    // outside the 8 by 8 viewport.
                    geometrygroup.Children.Add(GetLine(3, 8, 4, 8));
                    geometrygroup2.Children.Add(GetPoint(0, 0));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DiagonalBrick:
                    // The full upward diagonal (0,7) to (7,0), plus the lower half of the downward
                    // diagonal, (4,4) to (7,7), which starts at the middle of the first one.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 7));
                    geometrygroup.Children.Add(GetPoint(1, 6));
                    geometrygroup.Children.Add(GetPoint(2, 5));
                    geometrygroup.Children.Add(GetPoint(3, 4));
                    geometrygroup.Children.Add(GetPoint(4, 3));
                    geometrygroup.Children.Add(GetPoint(5, 2));
                    geometrygroup.Children.Add(GetPoint(6, 1));
                    geometrygroup.Children.Add(GetPoint(7, 0));
                    geometrygroup.Children.Add(GetPoint(4, 4));
                    geometrygroup.Children.Add(GetPoint(5, 5));
                    geometrygroup.Children.Add(GetPoint(6, 6));
                    geometrygroup.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.HorizontalBrick:
                    // The horizontal joints are (1,2)-(8,2) and (1,6)-(8,6) after widening. The
                    // vertical joints alternate: x = 0 runs from row 1 to row 5, and x = 4 is
                    // marked in rows 6, 7, 0 and 1, which join across the tile edge into one run.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(4, 0));
                    geometrygroup.Children.Add(GetPoint(4, 1));
                    geometrygroup.Children.Add(GetLine(0, 1, 0, 5));
                    geometrygroup.Children.Add(GetPoint(4, 6));
                    geometrygroup.Children.Add(GetPoint(4, 7));
                    geometrygroup.Children.Add(GetLine(1, 2, 7, 2));
                    geometrygroup.Children.Add(GetLine(1, 6, 7, 6));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Weave:
                    // 19 single-cell marks in an 8 by 8 tile, all on short diagonals. No GetLine
                    // runs are used.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(1, 1));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(0, 4));
                    geometrygroup.Children.Add(GetPoint(1, 3));
                    geometrygroup.Children.Add(GetPoint(3, 1));
                    geometrygroup.Children.Add(GetPoint(4, 0));
                    geometrygroup.Children.Add(GetPoint(5, 1));
                    geometrygroup.Children.Add(GetPoint(6, 2));
                    geometrygroup.Children.Add(GetPoint(7, 3));
                    geometrygroup.Children.Add(GetPoint(5, 3));
                    geometrygroup.Children.Add(GetPoint(4, 4));
                    geometrygroup.Children.Add(GetPoint(3, 5));
                    geometrygroup.Children.Add(GetPoint(2, 6));
                    geometrygroup.Children.Add(GetPoint(1, 7));
                    geometrygroup.Children.Add(GetPoint(3, 7));
                    geometrygroup.Children.Add(GetPoint(5, 5));
                    geometrygroup.Children.Add(GetPoint(6, 6));
                    geometrygroup.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Plaid:
                    // Rows 0, 1, 6 and 7 each have a four-cell run from x = 0 to 3. Rows 2 to 5
                    // mark alternate cells: even columns in rows 2 and 4, odd columns in rows 3
                    // and 5.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetLine(0, 0, 3, 0));
                    geometrygroup.Children.Add(GetLine(0, 1, 3, 1));
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(4, 2));
                    geometrygroup.Children.Add(GetPoint(6, 2));
                    geometrygroup.Children.Add(GetPoint(1, 3));
                    geometrygroup.Children.Add(GetPoint(3, 3));
                    geometrygroup.Children.Add(GetPoint(5, 3));
                    geometrygroup.Children.Add(GetPoint(7, 3));
                    geometrygroup.Children.Add(GetPoint(0, 4));
                    geometrygroup.Children.Add(GetPoint(2, 4));
                    geometrygroup.Children.Add(GetPoint(4, 4));
                    geometrygroup.Children.Add(GetPoint(6, 4));
                    geometrygroup.Children.Add(GetPoint(1, 5));
                    geometrygroup.Children.Add(GetPoint(3, 5));
                    geometrygroup.Children.Add(GetPoint(5, 5));
                    geometrygroup.Children.Add(GetPoint(7, 5));
                    geometrygroup.Children.Add(GetLine(0, 6, 3, 6));
                    geometrygroup.Children.Add(GetLine(0, 7, 3, 7));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Divot:
                    // Six single-cell marks in 64 cells: two in column 0, three close together
                    // around (3,6), and one at (7,2).
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 1));
                    geometrygroup.Children.Add(GetPoint(0, 3));
                    geometrygroup.Children.Add(GetPoint(3, 5));
                    geometrygroup.Children.Add(GetPoint(3, 7));
                    geometrygroup.Children.Add(GetPoint(4, 6));
                    geometrygroup.Children.Add(GetPoint(7, 2));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DottedGrid:
                    // Dots in every second cell along row 6 (x = 1, 3, 5 and 7) and down column 7
                    // (y = 0, 2, 4 and 6). They make a dotted grid with a crossing at (7,6).
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(1, 6));
                    geometrygroup.Children.Add(GetPoint(3, 6));
                    geometrygroup.Children.Add(GetPoint(5, 6));
                    geometrygroup.Children.Add(GetPoint(7, 6));
                    geometrygroup.Children.Add(GetPoint(7, 4));
                    geometrygroup.Children.Add(GetPoint(7, 2));
                    geometrygroup.Children.Add(GetPoint(7, 0));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.DottedDiamond:
                    // Dots every two cells on the diagonal through (0,0), and at (2,6) and (6,2).
                    // Those two, with (4,4) and (0,0) of the next tile, lie on x + y = 8, so the
                    // dots trace diamonds.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 0));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(4, 4));
                    geometrygroup.Children.Add(GetPoint(6, 6));
                    geometrygroup.Children.Add(GetPoint(2, 6));
                    geometrygroup.Children.Add(GetPoint(6, 2));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Shingle:
                    // 13 single-cell marks in an 8 by 8 tile, with no GetLine runs.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 3));
                    geometrygroup.Children.Add(GetPoint(1, 4));
                    geometrygroup.Children.Add(GetPoint(2, 5));
                    geometrygroup.Children.Add(GetPoint(3, 5));
                    geometrygroup.Children.Add(GetPoint(4, 6));
                    geometrygroup.Children.Add(GetPoint(5, 6));
                    geometrygroup.Children.Add(GetPoint(6, 7));
                    geometrygroup.Children.Add(GetPoint(4, 4));
                    geometrygroup.Children.Add(GetPoint(5, 3));
                    geometrygroup.Children.Add(GetPoint(6, 2));
                    geometrygroup.Children.Add(GetPoint(7, 2));
                    geometrygroup.Children.Add(GetPoint(7, 0));
                    geometrygroup.Children.Add(GetPoint(7, 1));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Trellis:
                    // In a 4 by 4 tile, rows 0 and 2 are full-width lines. Row 1 covers x = 1 to
                    // 2, and row 3 has only the end cells 0 and 3.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetLine(0, 0, 3, 0));
                    geometrygroup.Children.Add(GetLine(1, 1, 2, 1));
                    geometrygroup.Children.Add(GetLine(0, 2, 3, 2));
                    geometrygroup.Children.Add(GetPoint(0, 3));
                    geometrygroup.Children.Add(GetPoint(3, 3));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.Sphere:
                    // Short runs and single cells in an 8 by 8 tile. The group is drawn with the
                    // colours swapped, as set at the end of this case.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetLine(1, 0, 3, 0));
                    geometrygroup.Children.Add(GetLine(1, 1, 3, 1));
                    geometrygroup.Children.Add(GetPoint(0, 2));
                    geometrygroup.Children.Add(GetPoint(4, 2));
                    geometrygroup.Children.Add(GetLine(1, 3, 2, 3));
                    geometrygroup.Children.Add(GetPoint(0, 6));
                    geometrygroup.Children.Add(GetPoint(4, 6));
                    geometrygroup.Children.Add(GetLine(1, 7, 3, 7));
                    geometrygroup.Children.Add(GetLine(5, 7, 6, 7));
                    geometrygroup.Children.Add(GetLine(5, 3, 7, 3));
                    geometrygroup.Children.Add(GetLine(5, 4, 7, 4));
                    geometrygroup.Children.Add(GetLine(5, 5, 7, 5));
                    geometrygroup2.Children.Add(GetPoint(7, 7));
                    // The colours are swapped, so the listed marks are drawn in the background
                    // colour over a foreground-coloured field.
                    InvertColors(ref forecolor, ref backgroundcolor);
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.SmallGrid:
                    // Like Cross, but in a 4 by 4 tile. The lines are (0,0)-(4,0) and (0,0)-(0,4)
                    // after widening, so the grid cells are half the size.
                    tilewidth = 4;
                    tileheight = 4;
                    geometrygroup.Children.Add(GetLine(0, 0, 3, 0));
                    geometrygroup.Children.Add(GetLine(0, 0, 0, 3));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.SmallCheckerBoard:
                    tilewidth = 4;
                    tileheight = 4;
                    // Two 2 by 2 squares on the diagonal of a 4 by 4 tile. Rectangle mode fills
                    // them with the foreground colour to form the checkerboard.
                    geometrygroup.Children.Add(GetRect(0, 0, 2, 2));
                    geometrygroup.Children.Add(GetRect(2, 2, 2, 2));
                    primitive = HatchType.Rectangle;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.LargeCheckerBoard:
                    // The same layout as SmallCheckerBoard at twice the size: 4 by 4 squares at
                    // (0,0) and (4,4) in an 8 by 8 tile.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetRect(0, 0, 4, 4));
                    geometrygroup.Children.Add(GetRect(4, 4, 4, 4));
                    primitive = HatchType.Rectangle;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.OutlinedDiamond:
                    // The 14 marks outline a diamond whose top and left corners are (4,0) and
                    // (0,4). The right and bottom corners would fall at x = 8 and y = 8. Those are
                    // filled in by (0,4) of the tile to the right and (4,0) of the tile below.
                    tilewidth = 8;
                    tileheight = 8;
                    geometrygroup.Children.Add(GetPoint(0, 4));
                    geometrygroup.Children.Add(GetPoint(1, 3));
                    geometrygroup.Children.Add(GetPoint(2, 2));
                    geometrygroup.Children.Add(GetPoint(3, 1));
                    geometrygroup.Children.Add(GetPoint(4, 0));
                    geometrygroup.Children.Add(GetPoint(5, 1));
                    geometrygroup.Children.Add(GetPoint(6, 2));
                    geometrygroup.Children.Add(GetPoint(7, 3));
                    geometrygroup.Children.Add(GetPoint(7, 5));
                    geometrygroup.Children.Add(GetPoint(6, 6));
                    geometrygroup.Children.Add(GetPoint(5, 7));
                    geometrygroup.Children.Add(GetPoint(3, 7));
                    geometrygroup.Children.Add(GetPoint(2, 6));
                    geometrygroup.Children.Add(GetPoint(1, 5));
                    primitive = HatchType.Line;
                    break;
                case System.Drawing.Drawing2D.HatchStyle.SolidDiamond:
                    tilewidth = 7;
                    tileheight = 7;
                    geometrygroup.Children.Add(GetRect(1, 1, 5, 5));
                    // This is the same rotated square as DiagonalCross, but filled because the
                    // primitive is Rectangle.
                    geometrygroup.Transform = new RotateTransform(45, 3, 3);
                    primitive = HatchType.Rectangle;
                    break;

                #endregion
            }

            //get the 'background geometry' (to put behind the line drawing).
            GeometryDrawing geometrydrawingb = new GeometryDrawing(new SolidColorBrush(backgroundcolor), null, new RectangleGeometry(new Rect(0, 0, tilewidth, tileheight)));

            //setup the pen and the brush.
            SolidColorBrush brush = new SolidColorBrush(forecolor);
            // The pen is one unit wide, so a stroke centred on integer coordinates covers about
            // one hatch unit across.
            Pen pen = new Pen(brush, 1);
            // Frozen brushes and pens cannot be changed and can be shared by the frozen drawing
            // built from them.
            brush.Freeze();
            // The pen refers to the brush above, and both are frozen before any drawing uses them.
            pen.Freeze();

            // Brush and pen for the second group only, frozen for the same reason.
            SolidColorBrush redbrush = new SolidColorBrush(Colors.Red);
            // The colour is fixed here. It does not follow forecolor or any swap made by
            // InvertColors.
            Pen redpen = new Pen(redbrush, 1);
            redbrush.Freeze();
            redpen.Freeze();

            //setup the WPF brush.
            GeometryDrawing geometrydrawing = null;
            // This stays null when the second group has no children, and the layering step below
            // then skips it.
            GeometryDrawing geometrydrawing2 = null;
            // Rectangle fills the geometry and strokes nothing. Line strokes it with the one-unit
            // pen and fills nothing.
            switch (primitive) {
                case HatchType.Rectangle:
                    geometrydrawing = new GeometryDrawing(brush, null, geometrygroup);
                    // None of the Rectangle cases in the switch add to the second group, so with
                    // the listed styles this test is false here.
                    if (geometrygroup2.Children.Count > 0) {
                        geometrydrawing2 = new GeometryDrawing(redbrush, null, geometrygroup2);
                    }
                    break;
                // Every style except the checkerboards and SolidDiamond ends up here, including
                // the GetRect outline of DiagonalCross, which is stroked and not filled.
                case HatchType.Line:
                    geometrydrawing = new GeometryDrawing(null, pen, geometrygroup);
                    if (geometrygroup2.Children.Count > 0) {
                        geometrydrawing2 = new GeometryDrawing(null, redpen, geometrygroup2);
                    }
                    break;
            }

            // Children paint in the order they are added, so later entries cover earlier ones.
            DrawingGroup drawinggroup = new DrawingGroup();
            // Only DiagonalCross clears the flag. Every other style, including SolidDiamond with
            // the same rotated shape, gets aliased edges.
            if (usealiasededges) {
                // Aliased edges snap the one-unit strokes to whole device pixels instead of
                // blending them across neighbours.
                drawinggroup.SetValue(RenderOptions.EdgeModeProperty, EdgeMode.Aliased);
            }
            // When this is skipped, the group holds just two layers, the background and then the
            // foreground.
            if (geometrydrawing2 != null) {
                drawinggroup.Children.Add(geometrydrawing2);
            }
            // The opaque background goes before the foreground so the hatch marks stay on top.
            drawinggroup.Children.Add(geometrydrawingb);
            // The foreground is added last. With Rectangle it is a filled shape and with Line a
            // one-unit stroke, as chosen in the switch above.
            drawinggroup.Children.Add(geometrydrawing);

            // The layered group becomes the brush content. The settings below decide how that
            // content is sized and repeated.
            drawingbrush.Drawing = drawinggroup;
            // With no stretch, the drawing is not scaled to fit the viewport.
            drawingbrush.Stretch = System.Windows.Media.Stretch.None;
            // Absolute units make one hatch unit equal one device-independent unit, whatever size
            // the filled area is.
            drawingbrush.ViewportUnits = BrushMappingMode.Absolute;
            // The viewport uses the same size as the background rectangle. For example, Percent80
            // gives Rect(0, 0, 8, 7) for both, and Percent50 gives Rect(0, 0, 2, 2).
            drawingbrush.Viewport = new Rect(0, 0, tilewidth, tileheight);
            // The viewport rectangle repeats in both directions to fill the whole area.
            drawingbrush.TileMode = TileMode.Tile;
            // Freezing makes the brush read-only, and a frozen Freezable can be used from threads
            // other than the one that made it.
            drawingbrush.Freeze();
            // Each call builds new geometry, brushes and pens. Nothing is cached between calls.
            return drawingbrush;
        }

        /// <summary>
        /// Creates a line in hatchbrush units.
        /// </summary>
        /// <param name="X1"></param>
        /// <param name="Y1"></param>
        /// <param name="X2"></param>
        /// <param name="Y2"></param>
        /// <returns></returns>
        private static LineGeometry GetLine(int X1, int Y1, int X2, int Y2) {
            // The end point is made inclusive along each axis that changes. For example, (0,0,7,0)
            // becomes (0,0)-(8,0), the full span of 8 units. An axis that stays the same is left
            // unchanged.
            if (X1 != X2) {
                // For a vertical line, X1 equals X2, so only Y2 grows. (0,0,0,7) becomes
                // (0,0)-(0,8).
                X2++;
            }
            if (Y1 != Y2) {
                // For a diagonal both ends grow. (0,4,11,15) becomes (0,4)-(12,16). If an end were
                // smaller than its start, the increment would shorten the span: (5,0,2,0) would
                // become (5,0)-(3,0).
                Y2++;
            }
            // When both axes stay the same, neither is widened and the geometry has zero length.
            LineGeometry line = new LineGeometry(new Point(X1, Y1), new Point(X2, Y2));
            return line;
        }

        /// <summary>
        /// Creates a single point in hatchbrush units.
        /// </summary>
        /// <param name="X1"></param>
        /// <param name="Y1"></param>
        /// <returns></returns>
        private static LineGeometry GetPoint(int X1, int Y1) {
            // The line runs one unit diagonally, from (x,y) to (x+1,y+1), so that it marks roughly
            // the single unit cell at (x,y).
            LineGeometry line = new LineGeometry(new Point(X1, Y1), new Point(X1 + 1, Y1 + 1));
            // For example, GetPoint(3,5) gives (3,5)-(4,6). Marks in a diagonal run meet end to
            // end. For instance, (1,1) ends at (2,2), where the next mark begins.
            return line;
        }

        /// <summary>
        /// Creates a rectangle in hatchbrush units.
        /// </summary>
        /// <param name="X"></param>
        /// <param name="Y"></param>
        /// <param name="Width"></param>
        /// <param name="Height"></param>
        /// <returns></returns>
        private static RectangleGeometry GetRect(int X, int Y, int Width, int Height) {
            // X and Y give the top-left corner, and Width and Height give the size, not a second
            // corner.
            RectangleGeometry rect = new RectangleGeometry(new Rect(X, Y, Width, Height));
            // GetRect(2, 2, 2, 2) covers 2 to 4 on both axes, and GetRect(1, 1, 5, 5) covers 1 to
            // 6 before any transform is applied.
            return rect;
        }

        /// <summary>
        /// Inverts the colours of the forecolor and backcolor.
        /// </summary>
        /// <param name="clrForeColor"></param>
        /// <param name="clrBackColor"></param>
        private static void InvertColors(ref System.Windows.Media.Color clrForeColor, ref System.Windows.Media.Color clrBackColor) {
            // The two colours are swapped through the ref parameters, so the caller's locals
            // change. Calling this twice brings back the original order.
            System.Windows.Media.Color tmpColor = clrBackColor;
            // The back colour is saved first, because the next line overwrites it.
            clrBackColor = clrForeColor;
            // After this line the two ref parameters hold each other's values. Any brush built
            // later from them uses the swapped colours.
            clrForeColor = tmpColor;
        }
    }
}
