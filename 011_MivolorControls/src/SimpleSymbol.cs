/*
 * Builds the bitmap of a map symbol, either from an image file or by drawing a vector shape. With
 * a file path, Size and GetBitmap both go through LoadImage, which reads the file on first use and
 * keeps that one Bitmap for later calls. Otherwise GetBitmap makes a new 32-bit ARGB bitmap of the
 * stored size. It insets a box so the widest pen stays inside, and CreateShape builds a path in
 * that box chosen by the icon type. The path is then filled with each brush and stroked with each
 * pen, except for Point, which is a small dot in the first pen's colour.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace Mivolor.Controls
{
    /// <summary>
    /// Symbol drawn from its icon type: a shape of the given size, filled with the brushes and
    /// outlined with the pens (each in list order), or an image read from a file.
    /// </summary>
    public class SimpleSymbol : Symbol
    {
        private SymbolIconType _type;
        private Size _size;
        private List<Pen> _pens;
        private List<Brush> _brushes;
        private string _imagePath;
        private Bitmap _image;

        public SimpleSymbol(SymbolIconType type, Size size, List<Pen> pens, List<Brush> brushes)
        {
            _type = type;
            _size = size;
            // Null lists become empty ones, so GetBitmap's loops and the Point colour lookup need
            // no null checks; the image constructor relies on this when it passes null for both.
            _pens = pens ?? new List<Pen>();
            _brushes = brushes ?? new List<Brush>();
        }

        /// <summary>
        /// Symbol showing the image in the file; its size is the image's.
        /// </summary>
        public SimpleSymbol(SymbolIconType type, string imagePath)
            : this(type, Size.Empty, null, null)
        {
            // A non-null path switches Size and GetBitmap to the file image, while the stored
            // shape size stays Size.Empty.
            _imagePath = imagePath;
        }

        public SymbolIconType Type
        {
            get { return _type; }
        }

        public Size Size
        {
            // For an image symbol this loads the file on first read, so a missing or unreadable
            // file can throw here as well as in GetBitmap.
            get { return _imagePath != null ? LoadImage().Size : _size; }
        }

        /// <summary>
        /// The list itself is returned, not a copy, so adding or removing pens changes what the
        /// next GetBitmap draws.
        /// </summary>
        public List<Pen> Pens
        {
            get { return _pens; }
        }

        public List<Brush> Brushes
        {
            get { return _brushes; }
        }

        public string ImagePath
        {
            get { return _imagePath; }
        }

        /// <summary>
        /// Draws the symbol anew on each call, so changes to the pens show at once.
        /// </summary>
        public override Bitmap GetBitmap()
        {
            if (_imagePath != null)
            {
                // Every call returns the same cached Bitmap instance, shared by all callers.
                return LoadImage();
            }

            // Each side is at least one pixel, so a shape symbol built with Size.Empty yields a
            // 1x1 bitmap.
            Bitmap bitmap = new Bitmap(Math.Max(1, _size.Width), Math.Max(1, _size.Height), PixelFormat.Format32bppArgb);
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                // The outline is kept inside the bitmap: the shape is inset by half the widest pen.
                float inset = 0.5f;
                // Example: pens of width 1 and 4 give inset 2, so a 16x16 bitmap gets the box (2,
                // 2, 12, 12).
                foreach (Pen pen in _pens) inset = Math.Max(inset, pen.Width / 2f);
                RectangleF box = new RectangleF(inset, inset, bitmap.Width - 2 * inset, bitmap.Height - 2 * inset);

                using (GraphicsPath path = CreateShape(box))
                {
                    // Only the 3-pixel dot from CreateShape is drawn; brushes and any further pens
                    // are ignored.
                    if (_type == SymbolIconType.Point)
                    {
                        // A point is a dot in the colour of its first pen.
                        using (Brush dot = new SolidBrush(_pens.Count > 0 ? _pens[0].Color : Color.Black))
                            g.FillPath(dot, path);
                    }
                    else
                    {
                        // All fills come before any outline, so outlines lie on top, and a later
                        // brush paints over an earlier one.
                        foreach (Brush brush in _brushes) g.FillPath(brush, path);
                        foreach (Pen pen in _pens) g.DrawPath(pen, path);
                    }
                }
            }
            return bitmap;
        }

        private GraphicsPath CreateShape(RectangleF box)
        {
            GraphicsPath path = new GraphicsPath();
            float cx = box.X + box.Width / 2f;
            float cy = box.Y + box.Height / 2f;
            // Any type without its own case falls to the default ellipse that fills the box.
            switch (_type)
            {
                case SymbolIconType.Square:
                    path.AddRectangle(box);
                    break;
                case SymbolIconType.Triangle:
                    path.AddPolygon(new PointF[] {
                        new PointF(cx, box.Top), new PointF(box.Right, box.Bottom), new PointF(box.Left, box.Bottom) });
                    break;
                case SymbolIconType.Star:
                    PointF[] star = new PointF[10];
                    for (int i = 0; i < 10; i++)
                    {
                        // Five outer tips and five inner corners, the first tip pointing up.
                        double angle = -Math.PI / 2 + i * Math.PI / 5;
                        // Inner corners sit at 40% of the half width and half height, so the star
                        // stretches with the box's aspect.
                        float r = (i % 2 == 0) ? 1f : 0.4f;
                        star[i] = new PointF(cx + (float)Math.Cos(angle) * r * box.Width / 2f,
                                             cy + (float)Math.Sin(angle) * r * box.Height / 2f);
                    }
                    path.AddPolygon(star);
                    break;
                case SymbolIconType.Cross:
                    path.AddLine(cx, box.Top, cx, box.Bottom);
                    // StartFigure begins a separate open figure, so the two strokes are not joined
                    // by a connecting segment.
                    path.StartFigure();
                    path.AddLine(box.Left, cy, box.Right, cy);
                    break;
                case SymbolIconType.X:
                    path.AddLine(box.Left, box.Top, box.Right, box.Bottom);
                    path.StartFigure();
                    path.AddLine(box.Left, box.Bottom, box.Right, box.Top);
                    break;
                case SymbolIconType.Asterisk:
                    path.AddLine(cx, box.Top, cx, box.Bottom);
                    path.StartFigure();
                    path.AddLine(box.Left, box.Top, box.Right, box.Bottom);
                    path.StartFigure();
                    path.AddLine(box.Left, box.Bottom, box.Right, box.Top);
                    break;
                case SymbolIconType.Point:
                    // The dot is 3 pixels wide around the centre, whatever the symbol size.
                    path.AddEllipse(cx - 1.5f, cy - 1.5f, 3f, 3f);
                    break;
                default:
                    path.AddEllipse(box);
                    break;
            }
            return path;
        }

        private Bitmap LoadImage()
        {
            // The file is read only once; later calls reuse the stored Bitmap.
            if (_image == null)
            {
                _image = new Bitmap(_imagePath);
            }
            return _image;
        }
    }
}
