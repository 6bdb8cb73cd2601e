/*
 * Converts drawing objects from GDI+ to WPF: pens, brushes, dash styles, colours and fonts, plus
 * bitmaps in both directions. The list versions call the single-item converters and skip any item
 * that yields null. ConvertPen depends on ConvertBrush, which in turn uses ConvertColor, and every
 * converted WPF pen and brush is frozen. The class also transforms GDI+ bitmaps, in place or into
 * new ones: quarter-turn rotation of tiles, rotation by any angle onto an enlarged transparent
 * canvas, and alpha scaling. Rounded-rectangle filling builds a path that is a plain rectangle, a
 * rounded rectangle or a capsule depending on the radius.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;
using System.Drawing;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;
using Mivolor.Controls.Controls.Utils;
using System.IO;
using System.Windows.Media.Imaging;
using System.Windows.Interop;
using System.Windows;
using DrawingGraphics = System.Drawing.Graphics;
using System.Runtime.InteropServices;
using System.Drawing.Imaging;

namespace Mivolor.Controls
{
    /// <summary>
    /// Provides some utility methods to transform it between winforms and WPF.
    /// </summary>
    internal class DrawingUtils
    {
        /// <summary>
        /// A quarter turn in radians; RotateImage uses it and its multiples as quadrant bounds.
        /// </summary>
        internal const double pi2 = Math.PI/2;

        /// <summary>
        /// Deletes GDI object
        /// </summary>
        [DllImport("gdi32.dll", EntryPoint = "DeleteObject")]
        internal static extern Boolean DeleteObject(IntPtr hObject);


        /// <summary>
        /// Converts size of a GDI font to a size of a WPF one. 
        /// </summary>
        /// <param name="gdiFontSize">The size of a GDI font.</param>
        /// <returns>The size of the WPF font.</returns>
        internal static double ConvertFontSize(float gdiFontSize)
        {
            // GDI font sizes are in points (72 per inch) and WPF sizes in device-independent units
            // (96 per inch), so the size grows by a third: 12 becomes 16.
            return gdiFontSize * 96f / 72f;
        }

        /// <summary>
        /// Converts a List(System.Drawing.Pen) to List(System.Windows.Media.Pen)
        /// </summary>
        /// <param name="pens">List(System.Drawing.Pen)</param>
        /// <returns>List(System.Windows.Media.Pen)</returns>
        internal static List<System.Windows.Media.Pen> ConvertPens(List<System.Drawing.Pen> pens)
        {
            List<System.Windows.Media.Pen> result = new List<System.Windows.Media.Pen>();
            
            System.Windows.Media.Pen pen;
            // Pens that ConvertPen turns into null are dropped, so the result can be shorter than
            // the input and the indexes need not line up.
            foreach (System.Drawing.Pen item in pens)
            {
                pen = ConvertPen(item);
                if (pen != null)
                    result.Add(pen);
            }

            return result;
        }

        /// <summary>
        /// Converts a List(System.Drawing.Brush) to List(System.Windows.Media.Brush)
        /// </summary>
        /// <param name="brushes">List(System.Drawing.Brush)</param>
        /// <returns>List(System.Windows.Media.Brush)</returns>
        internal static List<System.Windows.Media.Brush> ConvertBrushes(List<System.Drawing.Brush> brushes)
        {
            List<System.Windows.Media.Brush> result = new List<System.Windows.Media.Brush>();
            
            System.Windows.Media.Brush brush;
            // Same rule as ConvertPens: brushes that ConvertBrush cannot map are left out rather
            // than added as null.
            foreach (System.Drawing.Brush item in brushes)
            {
                brush = ConvertBrush(item);
                if (brush != null)
                    result.Add(brush);
            }
            return result;
        }

        /// <summary>
        /// Converts System.Drawing.Pen to System.Windows.Media.Pen
        /// </summary>
        /// <param name="pen">System.Drawing.Pen</param>
        /// <returns>System.Windows.Media.Pen</returns>
        internal static System.Windows.Media.Pen ConvertPen(System.Drawing.Pen pen)
        {
            // A pen whose brush type ConvertBrush does not handle yields null, which ConvertPens
            // relies on to skip it.
            System.Windows.Media.Brush brush = ConvertBrush(pen.Brush);
            if (brush == null)
                return null;
            // Width is carried over as Thickness without unit conversion. Besides width, only the
            // miter limit and dash style are copied, so caps and joins keep the WPF defaults.
            System.Windows.Media.Pen p = new System.Windows.Media.Pen(brush, pen.Width);
            p.MiterLimit = pen.MiterLimit;
            p.DashStyle = ConvertDashStyle(pen.DashStyle);            

            // Frozen so the pen is read-only and can be shared across threads;
            // PenApplyPrintingScaleFactor therefore clones it rather than editing it.
            p.Freeze();

            return p;
        }

        /// <summary>
        /// Returns a modifiable clone and leaves the input untouched, even when the input is
        /// frozen; a thickness of 2 with factor 1.5 gives 3. The returned pen is not frozen.
        /// </summary>
        internal static System.Windows.Media.Pen PenApplyPrintingScaleFactor(System.Windows.Media.Pen pen, double factor)
        {
            var newPen = pen.Clone();
            newPen.Thickness = pen.Thickness*factor;
            return newPen;
        }

        /// <summary>
        /// Converts a System.Drawing.Drawing2D.DashStyle into a 
        /// System.Windows.Media.DashStyle
        /// </summary>
        /// <param name="style">System.Drawing.Drawing2D.DashStyle</param>
        /// <returns>System.Windows.Media.DashStyle</returns>
        internal static System.Windows.Media.DashStyle ConvertDashStyle(System.Drawing.Drawing2D.DashStyle style)
        {
            // Solid is the fallback for every style not listed below, including Custom, so custom
            // dash patterns become solid lines.
            System.Windows.Media.DashStyle dStyle = System.Windows.Media.DashStyles.Solid;

            if (style == System.Drawing.Drawing2D.DashStyle.Dash)
                dStyle = System.Windows.Media.DashStyles.Dash;
            else if (style == System.Drawing.Drawing2D.DashStyle.DashDot)
                dStyle = System.Windows.Media.DashStyles.DashDot;
            else if (style == System.Drawing.Drawing2D.DashStyle.DashDotDot)
                dStyle = System.Windows.Media.DashStyles.DashDotDot;
            else if (style == System.Drawing.Drawing2D.DashStyle.Dot)
                dStyle = System.Windows.Media.DashStyles.Dot;

            return dStyle;
        }

        /// <summary>
        /// Converts System.Drawing.Brush to System.Windows.Media.Brush
        /// </summary>
        /// <param name="brush">System.Drawing.Brush</param>
        /// <returns>System.Windows.Media.Brush</returns>
        internal static System.Windows.Media.Brush ConvertBrush(System.Drawing.Brush brush)
        {
            // Dispatches on the concrete GDI brush type. Each branch freezes the brush it builds,
            // and unhandled types fall through to the null return.
            if (brush is System.Drawing.Drawing2D.HatchBrush)
            {
                System.Drawing.Drawing2D.HatchBrush hBrush = (brush as System.Drawing.Drawing2D.HatchBrush);
                
                System.Windows.Media.Color foreground = ConvertColor(hBrush.ForegroundColor);
                System.Windows.Media.Color background = ConvertColor(hBrush.BackgroundColor);
                System.Windows.Media.DrawingBrush wBrush = Mivolor.Controls.HatchBrushFactory.GetHatchBrush(hBrush.HatchStyle, foreground, background);
                wBrush.Freeze();
                return wBrush;
            }
            else if (brush is System.Drawing.Drawing2D.LinearGradientBrush)
            {
                System.Windows.Media.LinearGradientBrush wBrush = new System.Windows.Media.LinearGradientBrush();
                System.Drawing.Drawing2D.LinearGradientBrush gBrush = (brush as System.Drawing.Drawing2D.LinearGradientBrush);

                // Absolute mapping uses the GDI rectangle's coordinates directly. The gradient
                // runs along the diagonal from the rectangle's bottom-left corner to its top-right
                // corner, and its direction comes only from that diagonal.
                wBrush.MappingMode = System.Windows.Media.BrushMappingMode.Absolute;
                wBrush.StartPoint = new System.Windows.Point(gBrush.Rectangle.Left, gBrush.Rectangle.Bottom);
                wBrush.EndPoint = new System.Windows.Point(gBrush.Rectangle.Right, gBrush.Rectangle.Top);

                // The two linear colours become stops at offsets 0 and 1.
                if (gBrush.LinearColors != null)
                {
                    System.Windows.Media.Color beginColor=ConvertColor(gBrush.LinearColors[0]);
                    System.Windows.Media.GradientStop gStop1=new System.Windows.Media.GradientStop(beginColor, 0d);

                    System.Windows.Media.Color endColor=ConvertColor(gBrush.LinearColors[1]);
                    System.Windows.Media.GradientStop gStop2 = new System.Windows.Media.GradientStop(endColor, 1d);

                    wBrush.GradientStops.Add(gStop1);
                    wBrush.GradientStops.Add(gStop2);
                }

                // Interpolation colours are appended after those two stops, each at its GDI
                // position, so both sets can end up in one brush.
                if (gBrush.InterpolationColors != null)
                {
                    for (int i = 0; i < gBrush.InterpolationColors.Colors.Length; i++)
                    {
                        System.Windows.Media.Color color=ConvertColor(gBrush.InterpolationColors.Colors[i]);

                        double offset=gBrush.InterpolationColors.Positions[i];
                        System.Windows.Media.GradientStop gStop = new System.Windows.Media.GradientStop(color, offset);

                        wBrush.GradientStops.Add(gStop);
                    }
                }
                wBrush.Freeze();
                return wBrush;
            }
            else if (brush is System.Drawing.Drawing2D.PathGradientBrush)
            {
                System.Windows.Media.RadialGradientBrush wBrush = new System.Windows.Media.RadialGradientBrush();
                System.Drawing.Drawing2D.PathGradientBrush gBrush = (brush as System.Drawing.Drawing2D.PathGradientBrush);

                // The origin and the centre both use the GDI centre point as an absolute position;
                // the radii span half of the GDI brush rectangle.
                wBrush.MappingMode = System.Windows.Media.BrushMappingMode.Absolute;
                // For a 100 by 40 rectangle the radii are 50 and 20.
                wBrush.RadiusX = gBrush.Rectangle.Width / 2d;
                wBrush.RadiusY = gBrush.Rectangle.Height / 2d;
                wBrush.GradientOrigin = new System.Windows.Point(gBrush.CenterPoint.X, gBrush.CenterPoint.Y);

                wBrush.Center = new System.Windows.Point(gBrush.CenterPoint.X, gBrush.CenterPoint.Y);

                if (gBrush.InterpolationColors != null)
                {
                    for (int i = 0; i < gBrush.InterpolationColors.Colors.Length; i++)
                    {
                        System.Windows.Media.Color color = ConvertColor(gBrush.InterpolationColors.Colors[i]);

                        // GDI path gradients count positions from the boundary (0) to the centre
                        // (1), while WPF radial offsets run from the centre outwards, so each
                        // position is reversed: 0.25 becomes 0.75.
                        double offset = 1d - gBrush.InterpolationColors.Positions[i];
                        System.Windows.Media.GradientStop gStop = new System.Windows.Media.GradientStop(color, offset);

                        wBrush.GradientStops.Add(gStop);
                    }
                }
                wBrush.Freeze();
                return wBrush;
            }
            else if (brush is System.Drawing.SolidBrush)
            {
                System.Windows.Media.SolidColorBrush wBrush = new System.Windows.Media.SolidColorBrush();
                System.Drawing.SolidBrush sBrush = (brush as System.Drawing.SolidBrush);

                // The solid colour is copied channel for channel through ConvertColor, alpha
                // included.
                wBrush.Color = ConvertColor(sBrush.Color);
                wBrush.Freeze();
                return wBrush;
            }
            else if (brush is System.Drawing.TextureBrush)
            {
                System.Windows.Media.ImageBrush wBrush = new ImageBrush();
                System.Drawing.TextureBrush tBrush = (brush as System.Drawing.TextureBrush);

                System.Drawing.Image image = tBrush.Image;
                // Only Bitmap images are converted; any other image type leaves this branch, and
                // the method returns null.
                if (image is System.Drawing.Bitmap)
                {
                    System.Drawing.Bitmap bitmap = (image as System.Drawing.Bitmap);
                    System.Windows.Media.Imaging.BitmapSource bs = Mivolor.Controls.Controls.Utils.BitmapUtils.BitmapToSource(bitmap);
                    wBrush.ImageSource = bs;

                    // Clamp maps to no tiling; any wrap mode not listed keeps the ImageBrush
                    // default tile mode.
                    if(tBrush.WrapMode==System.Drawing.Drawing2D.WrapMode.Clamp)
                        wBrush.TileMode=System.Windows.Media.TileMode.None;
                    else if(tBrush.WrapMode==System.Drawing.Drawing2D.WrapMode.Tile)
                        wBrush.TileMode=System.Windows.Media.TileMode.Tile;
                    else if(tBrush.WrapMode==System.Drawing.Drawing2D.WrapMode.TileFlipX)
                        wBrush.TileMode = System.Windows.Media.TileMode.FlipX;
                    else if (tBrush.WrapMode == System.Drawing.Drawing2D.WrapMode.TileFlipXY)
                        wBrush.TileMode = System.Windows.Media.TileMode.FlipXY;
                    else if (tBrush.WrapMode == System.Drawing.Drawing2D.WrapMode.TileFlipY)
                        wBrush.TileMode = System.Windows.Media.TileMode.FlipY;
                    wBrush.Freeze();
                    return wBrush;
                }
            }

            // Null signals an unsupported brush to ConvertPen, ConvertPens and ConvertBrushes.
            return null;
        }

        /// <summary>
        /// Converts System.Drawing.Color to System.Windows.Media.Color
        /// </summary>
        /// <param name="c">System.Drawing.Color</param>
        /// <returns>System.Windows.Media.Color</returns>
        internal static System.Windows.Media.Color ConvertColor(System.Drawing.Color c)
        {
            // Both colour types use 8-bit ARGB channels, so the values copy across unchanged.
            return System.Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B);
        }


        /// <summary>
        /// Converts System.Drawing.Font to System.Windows.Media.Typeface
        /// </summary>
        /// <param name="font">System.Drawing.Font</param>
        /// <returns>System.Windows.Media.Typeface</returns>
        internal static System.Windows.Media.Typeface ConvertFont(System.Drawing.Font font)
        {
            // Only bold and italic carry over, and stretch stays Normal. Underline, strikeout and
            // size do not reach the result, since a Typeface holds no size.
            System.Windows.FontStyle foStyle = System.Windows.FontStyles.Normal;
            System.Windows.FontWeight foWeight = System.Windows.FontWeights.Normal;
            System.Windows.FontStretch foStretch = System.Windows.FontStretches.Normal;

            if (font.Bold == true)
                foWeight = FontWeights.Bold;
            if (font.Italic == true)
                foStyle = System.Windows.FontStyles.Italic;
            // The WPF family is looked up by the GDI family name.
            System.Windows.Media.Typeface typeface = new Typeface(new System.Windows.Media.FontFamily(font.FontFamily.Name), foStyle, foWeight, foStretch);
            return typeface;
        }

        /// <summary>
        /// Round-trips the WPF image through BMP bytes in memory so that GDI+ can decode it.
        /// </summary>
        internal static Bitmap BitmapFromSource(BitmapSource bitmapsource)
        {
            Bitmap bitmap;
            // An independent copy of the Bitmap is made while the stream is still open; the stream
            // is disposed when the using block ends.
            using (MemoryStream outStream = new MemoryStream())
            {
                BitmapEncoder enc = new BmpBitmapEncoder();
                enc.Frames.Add(BitmapFrame.Create(bitmapsource));
                enc.Save(outStream);
                // GDI+ keeps reading a Bitmap's source stream for the Bitmap's lifetime. That is
                // why the stream bitmap is copied before both it and the stream are disposed.
                using (System.Drawing.Bitmap streamBitmap = new System.Drawing.Bitmap(outStream))
                    bitmap = new System.Drawing.Bitmap(streamBitmap);
            }
            return bitmap;
        }

        internal static BitmapSource BitmapToSource(Bitmap bitmap)
        {
            // GetHbitmap creates a GDI bitmap handle that the caller owns. The finally block
            // deletes it even when CreateBitmapSourceFromHBitmap throws, since the garbage
            // collector does not free GDI handles.
            IntPtr hBitmap = bitmap.GetHbitmap();

            BitmapSizeOptions sizeOptions = BitmapSizeOptions.FromEmptyOptions();

            BitmapSource result;
            try
            {
                // No palette and an empty source rectangle, which takes the whole bitmap.
                result = Imaging.CreateBitmapSourceFromHBitmap(
                     hBitmap,
                     IntPtr.Zero,
                     System.Windows.Int32Rect.Empty,
                     sizeOptions);
            }
            finally
            {
                DeleteObject(hBitmap);
            }

            // Frozen so the result can be used from threads other than the one that created it.
            result.Freeze();

            return result;
        }

        /// <summary>
        /// Rotates the bitmap in place by quarter turns. GDI+ RotateFlip turns clockwise, so West
        /// is a quarter turn clockwise, East three quarter turns and South a half turn; any other
        /// orientation leaves the bitmap unchanged.
        /// </summary>
        internal static void RotateTile(Bitmap bitmap, OrientationType orient)
        {
            // The lock only serialises against other code that locks the same Bitmap object.
            lock(bitmap)
            {
                switch (orient)
                {
                    case OrientationType.South:
                        bitmap.RotateFlip(RotateFlipType.Rotate180FlipNone);
                        break;
                    case OrientationType.East:
                        bitmap.RotateFlip(RotateFlipType.Rotate270FlipNone);
                        break;
                    case OrientationType.West:
                        bitmap.RotateFlip(RotateFlipType.Rotate90FlipNone);
                        break;
                }
            }
        }

        /// <summary>
        /// Unlike the Bitmap overload, this one leaves the input untouched and returns a new image.
        /// The input is copied into a WriteableBitmap and converted to premultiplied BGRA before
        /// being rotated by the same angles.
        /// </summary>
        internal static WriteableBitmap RotateTile(BitmapSource bitmap, OrientationType orient)
        {
            var newImage = BitmapFactory.ConvertToPbgra32Format((BitmapSource)new WriteableBitmap(bitmap));
            switch (orient)
            {
                case OrientationType.South:
                    return newImage.Rotate(180);
                case OrientationType.East:
                    return newImage.Rotate(270);
                case OrientationType.West:
                    return newImage.Rotate(90);
                // Any other orientation returns the converted copy unrotated.
                default:
                    return newImage;
            }
        }

        /// <summary>
        /// Draws the image rotated by angle degrees onto a new transparent bitmap just large enough
        /// to hold it. As the destination points below show, positive angles turn clockwise on
        /// screen.
        /// </summary>
        internal static Bitmap RotateImage(System.Drawing.Image image, float angle)
        {
            if (image == null)
                throw new ArgumentNullException("image");

            double width = image.Width;
            double height = image.Height;
            //уголок в радианах
            double angle_rad = angle * Math.PI / 180;
            // Negative angles are raised by whole turns, so -30 degrees becomes 330 degrees, about
            // 5.76 radians, which lands in the fourth quadrant.
            while(angle_rad<0)
                angle_rad+=2*Math.PI;

            //найдём размер картинки, которая вместит в себя повёрнутый тайл
            double A, B, A2, B2;
            // In the first and third quadrants, cosine and sine give the projections directly; in
            // the second and fourth they swap and trade width for height. In every quadrant the
            // canvas is therefore width times |cos| plus height times |sin| wide, and width times
            // |sin| plus height times |cos| high.
            if ((angle_rad >= 0 && angle_rad < pi2) || (angle_rad >= Math.PI && angle_rad < 3*Math.PI/2))
            {
                A = Math.Abs(Math.Cos(angle_rad)) * width;
                B = Math.Abs(Math.Sin(angle_rad)) * width;

                A2 = Math.Abs(Math.Cos(angle_rad)) * height;
                B2 = Math.Abs(Math.Sin(angle_rad)) * height;
            }
            else
            {
                A = Math.Abs(Math.Sin(angle_rad)) * height;
                B = Math.Abs(Math.Cos(angle_rad)) * height;

                A2 = Math.Abs(Math.Sin(angle_rad)) * width;
                B2 = Math.Abs(Math.Cos(angle_rad)) * width;
            }

            // Example: a 100 by 50 image at 30 degrees gives A 86.6, B 50, A2 43.3 and B2 25, so W
            // is 111.6 and H is 93.3.
            double W = A + B2;
            double H = A2 + B;

            // Rounded up so that no fractional edge is clipped: the example becomes 112 by 94.
            int w = (int)Math.Ceiling(W);
            int h = (int)Math.Ceiling(H);

            // A new 32bpp ARGB bitmap starts fully transparent, so the corners the rotated image
            // does not cover stay clear.
            Bitmap newBitmap = new Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            using (DrawingGraphics g = DrawingGraphics.FromImage(newBitmap))
            {
                System.Drawing.Point[] destPoints;

                // DrawImage maps the source's upper-left, upper-right and lower-left corners to
                // these three points in turn; in the 30-degree example they are (25, 0), (112, 50)
                // and (0, 43). Coordinates are truncated to whole pixels.
                if (angle_rad >= 0 && angle_rad < pi2)
                    destPoints = new System.Drawing.Point[] { new System.Drawing.Point((int)B2, 0), new System.Drawing.Point(w, (int)B), new System.Drawing.Point(0, (int)A2) };
                else if (angle_rad >= pi2 && angle_rad < Math.PI)
                    destPoints = new System.Drawing.Point[] { new System.Drawing.Point(w, (int)B), new System.Drawing.Point((int)A, h), new System.Drawing.Point((int)B2, 0) };
                else if (angle_rad >= Math.PI && angle_rad < 3 * Math.PI / 2)
                    destPoints = new System.Drawing.Point[] { new System.Drawing.Point((int)A, h), new System.Drawing.Point(0, (int)A2), new System.Drawing.Point(w, (int)B) };
                else
                    destPoints = new System.Drawing.Point[] { new System.Drawing.Point(0, (int)A2), new System.Drawing.Point((int)B2, 0), new System.Drawing.Point((int)A, h) };

                g.DrawImage(image, destPoints);
            }
            return newBitmap;
        }

        /// <summary>
        /// Copies the image with its alpha multiplied by transparency, using a colour matrix whose
        /// only non-identity entry is the alpha scale. A value of 1 keeps the image as it is, 0.5
        /// turns alpha 255 into about 128, and 0 makes the image invisible.
        /// </summary>
        internal static Bitmap TransparentImage(System.Drawing.Image image, float transparency)
        {
            if (image == null)
                throw new ArgumentNullException("image");

            int width = image.Width;
            int height = image.Height;
            Bitmap bitmap = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            using (DrawingGraphics g = DrawingGraphics.FromImage(bitmap))
            {
                float[][] colorMatrixElements = {
                                       new float[]{1.0f, 0.0f, 0.0f, 0.0f, 0.0f},
                                       new float[]{0.0f, 1.0f, 0.0f, 0.0f, 0.0f},
                                       new float[]{0.0f, 0.0f, 1.0f, 0.0f, 0.0f},
                                       new float[]{0.0f, 0.0f, 0.0f, transparency, 0.0f}, 
                                       new float[]{0.0f, 0.0f, 0.0f, 0.0f, 1.0f}};

                ColorMatrix colorMatrix = new ColorMatrix(colorMatrixElements);

                ImageAttributes imgAtt = new ImageAttributes();
                imgAtt.SetColorMatrix(colorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
                // Source and destination rectangles are the same size, so only alpha changes, not
                // scale or position.
                g.DrawImage(image, new Rectangle(0, 0, width, height), 0, 0, width, height, GraphicsUnit.Pixel, imgAtt);
            }

            return bitmap;
        }

        /// <summary>
        /// Integer overload that converts each value to float and defers to the float version.
        /// </summary>
        internal static void FillRoundRectangle(DrawingGraphics g, System.Drawing.Brush brush, int x, int y, int width, int height, int radius)
        {
            float fx = Convert.ToSingle(x);
            float fy = Convert.ToSingle(y);
            float fwidth = Convert.ToSingle(width);
            float fheight = Convert.ToSingle(height);
            float fradius = Convert.ToSingle(radius);
            FillRoundRectangle(g, brush, fx, fy, fwidth, fheight, fradius);
        }

        internal static void FillRoundRectangle(DrawingGraphics g, System.Drawing.Brush brush, float x, float y, float width, float height, float radius)
        {
            RectangleF baseRect = new RectangleF(x, y, width, height);
            // The path is a rectangle, a rounded rectangle or a capsule depending on the radius.
            System.Drawing.Drawing2D.GraphicsPath path = _GetRoundedRect(baseRect, radius);
            g.FillPath(brush, path);
        } // FillRoundRectangle

        private static System.Drawing.Drawing2D.GraphicsPath _GetRoundedRect(RectangleF baseRect, float radius)
        {
            System.Drawing.Drawing2D.GraphicsPath gp;
            // A zero or negative radius gives plain square corners.
            if (radius <= 0.0F)
            {
                gp = new System.Drawing.Drawing2D.GraphicsPath();
                gp.AddRectangle(baseRect);
                gp.CloseFigure();
                return gp;
            }
            // If the corner radius is greater than or equal to 
            // half the width, or height (whichever is shorter) 
            // then return a capsule instead of a lozenge.
            if (radius >= (Math.Min(baseRect.Width, baseRect.Height)) / 2.0)
                return _GetCapsule(baseRect);

            // Each corner is a quarter arc inside a square whose side is twice the radius. For a
            // 100 by 50 rectangle at the origin with radius 10, the squares sit at (0,0), (80,0),
            // (80,30) and (0,30).
            float diameter = radius * 2.0F;
            SizeF sizeF = new SizeF(diameter, diameter);
            RectangleF arc = new RectangleF(baseRect.Location, sizeF);
            gp = new System.Drawing.Drawing2D.GraphicsPath();
            // The arcs go clockwise from the top-left. AddArc joins each new arc to the previous
            // one with a straight line, and CloseFigure adds the left edge.
            gp.AddArc(arc, 180, 90);

            arc.X = baseRect.Right - diameter;
            gp.AddArc(arc, 270, 90);

            arc.Y = baseRect.Bottom - diameter;
            gp.AddArc(arc, 0, 90);

            arc.X = baseRect.Left;
            gp.AddArc(arc, 90, 90);

            gp.CloseFigure();
            return gp;
        }

        /// <summary>
        /// Rounds the shorter sides fully: a 100 by 40 rectangle gets two half-circles of diameter
        /// 40. The left one is swept from 90 to 270 degrees and the right one from 270 onwards,
        /// joined by the straight top and bottom edges.
        /// </summary>
        private static System.Drawing.Drawing2D.GraphicsPath _GetCapsule(RectangleF baseRect)
        {
            float diameter;
            RectangleF arc;
            System.Drawing.Drawing2D.GraphicsPath gp = new System.Drawing.Drawing2D.GraphicsPath();
            try
            {
                if (baseRect.Width > baseRect.Height)
                {
                    // Return horizontal capsule 
                    diameter = baseRect.Height;
                    SizeF sizeF = new SizeF(diameter, diameter);
                    arc = new RectangleF(baseRect.Location, sizeF);
                    gp.AddArc(arc, 90, 180);
                    arc.X = baseRect.Right - diameter;
                    gp.AddArc(arc, 270, 180);
                }
                else if (baseRect.Width < baseRect.Height)
                {
                    // Return vertical capsule 
                    diameter = baseRect.Width;
                    SizeF sizeF = new SizeF(diameter, diameter);
                    arc = new RectangleF(baseRect.Location, sizeF);
                    gp.AddArc(arc, 180, 180);
                    arc.Y = baseRect.Bottom - diameter;
                    gp.AddArc(arc, 0, 180);
                }
                else
                {
                    // Return circle 
                    gp.AddEllipse(baseRect);
                }
            }
            catch
            {
                // Any exception while building the arcs falls back to an ellipse over the same
                // rectangle; the finally block closes the figure in every case.
                gp.AddEllipse(baseRect);
            }
            finally
            {
                gp.CloseFigure();
            }
            return gp;
        } // GetCapsule
    } // DrawingUtils
}
