/*
 * Builds a georeferenced discrete image from 256-pixel tiles fetched through
 * BDiscreteImage.LoadImageTile. BuildImage sizes an output bitmap, queues one thread-pool work
 * item per tile and returns at once. Each work item paints its tile into the shared bitmap under a
 * lock and counts the finished tiles. The item that completes the last tile may draw a red cross
 * hair at the marker, then passes the bitmap to a callback. For LoadPreview and
 * GenerateForPrinting, that callback stores the bitmap and raises OnPreviewLoadedEvent. Progress
 * is reported through Writing, and tile failures through IsError and ErrorMessage.
 */
using CALTALOR;
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Media.Imaging;
using Mivolor.Controls.Controls.Utils;
using Mivolor.Controls.Utils;

namespace Mivolor.Controls
{
    /// <summary>A class representing a georeferenced discrete image.</summary>
    public class DiscreteImageRaster
    {
        public delegate void PreviewLoaded(object source, EventArgs e);
        /// <summary>Occurs when the preview is loaded.</summary>
        public event EventHandler OnPreviewLoadedEvent;

        /// <summary>
        /// Signature of the Writing progress event, which is raised from thread-pool threads during
        /// a build.
        /// </summary>
        public delegate void WriteEventHandler(WriteEventArgs evt);
        /// <summary>Occurs when the file (mosaic) writing progress.</summary>
        public event WriteEventHandler Writing;

        /// <summary>The BDiscreteImage object.</summary>
        public CALTALOR.BDiscreteImage BDiscreteImage;
        /// <summary>The X coordinate of the marker.</summary>
        public double pixelx;
        /// <summary>The Y coordinate of the marker</summary>
        public double pixely;
        /// <summary>
        /// BuildImage clears this and IsError at the start, and a failed tile sets both, so after a
        /// build they describe the last recorded failure.
        /// </summary>
        public String ErrorMessage = String.Empty;
        public BitmapSource _PreviewBitmapSource;
        public System.Drawing.Bitmap _PreviewBitmap;
        public bool IsError = false;

        /// <summary>Initializes a new instance of the <see cref="DiscreteImageRaster"/> class.</summary>
        /// <param name="p_BDiscreteImage">The BDiscreteImage object.</param>
        public DiscreteImageRaster(CALTALOR.BDiscreteImage p_BDiscreteImage)
        {
            // The marker position is taken once here, in full-resolution pixels, and used later to
            // place the cross hair.
            this.pixelx = p_BDiscreteImage.SelectedPixelX;
            this.pixely = p_BDiscreteImage.SelectedPixelY;
            this.BDiscreteImage = p_BDiscreteImage;
        }


        /// <summary>Load preview</summary>
        public void LoadPreview()
        {
            // Preview build at level 4, scaled down by 8, with the cross hair. The callback runs
            // on a thread-pool thread, so subscribers of OnPreviewLoadedEvent are not on the
            // caller's thread.
            BuildImage(4, true, true, delegate(CALTALOR.BDiscreteImage bDiscreteImage, Bitmap bitmap, int level)
                                          {
                                              this._PreviewBitmap = bitmap;
                                              this._PreviewBitmapSource = BitmapUtils.BitmapToSource(bitmap);
                                              if (OnPreviewLoadedEvent != null) OnPreviewLoadedEvent(this, new EventArgs());
                                          });
        }

        /// <summary>Generate image for printing</summary>
        public void GenerateForPrinting()
        {

            // Print build at level 1 at full image size, with no cross hair. It stores its result
            // in the same fields and raises the same event as the preview.
            BuildImage(1, false, false, delegate(CALTALOR.BDiscreteImage bDiscreteImage, Bitmap bitmap, int level)
                                            {
                                                this._PreviewBitmap = bitmap;
                                                this._PreviewBitmapSource = BitmapUtils.BitmapToSource(bitmap);
                                                if (OnPreviewLoadedEvent != null) OnPreviewLoadedEvent(this, new EventArgs());
                                            });
        }

        /// <summary>
        /// Invoked once per BuildImage, after the last tile, with the finished bitmap and the level
        /// that was requested.
        /// </summary>
        public delegate void ImageBuiltDelegate(CALTALOR.BDiscreteImage bDiscreteImage, Bitmap bitmap, int level);

        /// <summary>Builds the image.</summary>
        /// <param name="level">The level.</param>
        /// <param name="Scale">if set to <c>true</c> [scale].</param>
        /// <param name="showCross">if set to <c>true</c> [show cross].</param>
        /// <param name="imageBuiltDelegate">The image built delegate.</param>
        public void BuildImage(int level, bool Scale, bool showCross, ImageBuiltDelegate imageBuiltDelegate)
        {

            try
            {
                WaitCallback callBack = null;

                IsError = false;
                ErrorMessage = String.Empty;

                int maximumProcesses = 100, completedProcesses = 0;
                // Compute scale factor
                int factor = 1;
                if (Scale)
                {
                    // Each level above 1 halves the size. For example, level 4 gives 1 << 3 = 8.
                    factor = 1 << (level - 1);
                }
                // Compute image size
                int imageHeight, imageWidth;
                if (Scale)
                {
                    // Partial pixels are rounded up. For example, 1000 × 600 at factor 8 gives 125
                    // × 75.
                    imageWidth = (int)(Math.Ceiling(BDiscreteImage.ImageCols / (double)factor));
                    imageHeight = (int)(Math.Ceiling(BDiscreteImage.ImageRows / (double)factor));
                }
                else
                {
                    imageWidth = BDiscreteImage.ImageCols;
                    imageHeight = BDiscreteImage.ImageRows;
                }

                // Tiles are 256 px square, and a partial edge tile counts as a whole one. For
                // example, 1000 × 600 unscaled gives 4 × 3 = 12 tiles.
                int iTilesX = (int)(Math.Ceiling(imageWidth / 256.0));
                int iTilesY = (int)(Math.Ceiling(imageHeight / 256.0));

                // This bitmap is shared by all work items and is finally handed to
                // imageBuiltDelegate.
                Bitmap bmpOut = new Bitmap(imageWidth, imageHeight);

                int nTile = 0;
                // Progress is measured in tile columns, not tiles.
                maximumProcesses = iTilesX;

                OnWriting(new WriteEventArgs(completedProcesses, maximumProcesses, "ProcessingImage"));

                for (int i = 0; i < iTilesX; i++)
                {
                    for (int j = 0; j < iTilesY; j++)
                    {
                        // A single closure is created and reused for every tile. It captures
                        // bmpOut, nTile, the level and the flags, and receives the tile's column
                        // and row as its int[] state.
                        if (callBack == null)
                        {
                            callBack = delegate(Object unused)
                            {
                                int col = ((int[])unused)[0], row = ((int[])unused)[1];
                                try
                                {
                                    System.Drawing.Bitmap aBitmap = null;

                                    BLerror depackError = BDiscreteImage.LoadImageTile(out aBitmap, level, col, row);

                                    if (depackError == BLerror.BL_NO_ERROR)
                                    {
                                        // Tiles are drawn from several threads at once, so drawing
                                        // into bmpOut is serialized on the bitmap itself.
                                        lock (bmpOut)
                                        {
                                            using (Graphics gr = Graphics.FromImage(bmpOut))
                                            {
                                                gr.DrawImage(aBitmap, col * 256, row * 256);
                                            }
                                        }
                                        aBitmap.Dispose();
                                    }
                                    else if (depackError != BLerror.BL_NO_ERROR && depackError != BLerror.BL_USER_CANCEL)
                                    {
                                        IsError = true;
                                        ErrorMessage = "Could not download tile " + BDiscreteImage.ID + ": z:" + level + " x:" + col + " y:" + row;
                                    }
                                    lock (this)
                                    {
                                        nTile++;
                                        // Only the work item that brings the count to iTilesX ×
                                        // iTilesY finishes the image. BuildImage has already
                                        // returned by then.
                                        if (nTile == (iTilesX * iTilesY))
                                        {
                                            if (showCross)
                                            {
                                                double posx, posy;
                                                if (Scale)
                                                {
                                                    // The marker is scaled to match the smaller bitmap.
                                                    // For example, pixelx 400 at factor 8 becomes 50.
                                                    posx = this.pixelx / factor;
                                                    posy = this.pixely / factor;
                                                }
                                                else
                                                {
                                                    posx = this.pixelx;
                                                    posy = this.pixely;
                                                }
                                                using (Graphics gr = Graphics.FromImage(bmpOut))
                                                {
                                                    DrawCrossHair(gr, new Point((int)posx, (int)posy), Color.Red);
                                                }
                                            }
                                            imageBuiltDelegate(BDiscreteImage, bmpOut, level);

                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    throw;
                                }
                                finally
                                {
                                    // A progress step is taken whenever the finished-tile count is
                                    // a multiple of the rows per column. For 4 × 3 tiles, that
                                    // happens at 3, 6, 9 and 12, which gives four steps against a
                                    // maximum of 4.
                                    if (nTile % iTilesY == 0)
                                    {
                                        lock (this)
                                        {
                                            completedProcesses++;
                                            this.OnWriting(new WriteEventArgs(completedProcesses,
                                                                              maximumProcesses, null));
                                        }
                                    }
                                }
                            };
                        }
                        // The state array is {column, row}, and each tile is drawn at column ×
                        // 256, row × 256.
                        ThreadPool.QueueUserWorkItem(callBack, new int[] { i, j });                        
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Draws four arms, each running from 3 px to 20 px away from the center with a 3 px pen.
        /// This leaves the center itself undrawn.
        /// </summary>
        private void DrawCrossHair(Graphics gr, Point center, Color color)
        {
            int d1 = 3;
            int d2 = 20;
            Pen pen = new Pen(color, 3);
            gr.DrawLine(pen, center.X - d1, center.Y, center.X - d2, center.Y);
            gr.DrawLine(pen, center.X + d1 + 1, center.Y, center.X + d2, center.Y);
            gr.DrawLine(pen, center.X, center.Y - d1, center.X, center.Y - d2);
            gr.DrawLine(pen, center.X, center.Y + d1 + 1, center.X, center.Y + d2);                                                
        }

        /// <summary>
        /// This is null until a build has completed through LoadPreview or GenerateForPrinting.
        /// </summary>
        public BitmapSource PreviewBitmap { get { return this._PreviewBitmapSource; } }

        /// <summary>
        /// Does nothing when Writing has no subscribers.
        /// </summary>
        private void OnWriting(WriteEventArgs writeEventArg)
        {
            if (Writing != null)
            {
                Writing(writeEventArg);
            }
        }
    }
}
