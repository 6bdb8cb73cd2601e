using System;
using System.Windows.Media.Imaging;

namespace CALTALOR
{
    /// <summary>
    /// API class wrapping a BiscreteImage object from QUAVENIA.
    /// </summary>
    public class BDiscreteImage : IDisposable
    {
        /// <summary>
        /// Transformation directions for image coordinates, get from locating / DEM coordinates.
        /// </summary>
        public enum BLtransformationDirection
        {
            BL_TO_WORLD = 0,            ///< Transform location coordinates to DEM coordinates.
            BL_TO_DISCRETE_IMAGE = 1,   ///< Transform DEM coordinates to image pixel coordinates.
            BL_TO_DISCRETE_IMAGE_3D = 2 ///< Transform 3D coordinates (DEM coordinates and height information) to image pixel coordinates.
        };

        /// <summary>
        /// Native handle of the image; -1 marks a released wrapper, and every member checks it
        /// before calling into the native side.
        /// </summary>
        private int discreteImage;
        /// <summary>
        /// Maps the public enum onto the native one by name, so the numeric values of the two enums
        /// need not match. Any value outside the three members falls back to BL_TO_WORLD.
        /// </summary>
        static NatBDiscreteImage.BLtransformationDirection ConvertBLtransformationDirection(BLtransformationDirection transformationDirection)
        {
            // The switch matches on a local copy; the result is the same as matching on the
            // parameter directly.
            BLtransformationDirection tmp = transformationDirection;
            switch (tmp)
            {
                case BLtransformationDirection.BL_TO_DISCRETE_IMAGE: return NatBDiscreteImage.BLtransformationDirection.BL_TO_DISCRETE_IMAGE;
                case BLtransformationDirection.BL_TO_DISCRETE_IMAGE_3D: return NatBDiscreteImage.BLtransformationDirection.BL_TO_DISCRETE_IMAGE_3D;
                case BLtransformationDirection.BL_TO_WORLD: return NatBDiscreteImage.BLtransformationDirection.BL_TO_WORLD;
                default: return NatBDiscreteImage.BLtransformationDirection.BL_TO_WORLD;
            }
        }

        /// <summary>
        /// Native calls take the reader lock and construction and release take the writer lock.
        /// This way the handle cannot be released and reset to -1 while another thread is inside a
        /// native call.
        /// </summary>
        private System.Threading.ReaderWriterLock rwl = new System.Threading.ReaderWriterLock();

        /// <summary>
        /// The wrapper clones the handle it receives. Its own Dispose or finalizer then releases
        /// that reference without depending on the lifetime of the caller's handle.
        /// </summary>
        internal BDiscreteImage(int discreteImage)
        {
            // ReaderWriterLock throws an ApplicationException if the lock is not granted within
            // 60000 ms; it does not return false.
            rwl.AcquireWriterLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                this.discreteImage = discreteImage;
                // The handle is stored before the clone call. Each clone made here is matched by
                // exactly one BDiscreteImage_Dispose, in Dispose or in the finalizer.
                NatQUAVENIA.BDiscreteImage_Clone(discreteImage);
            }
            finally
            {
                rwl.ReleaseWriterLock();
            }
        }

        /// <summary>
        /// Destructor of the class, deallocates all internal memory variables of the SDK, including the BDiscreteImage object.
        /// </summary>
        public void Dispose()
        {
            // The writer lock waits for all readers to finish, so no native call is still using
            // the handle when it is released.
            rwl.AcquireWriterLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                // Dispose can be called more than once; only the first call releases the handle.
                if (discreteImage != -1)
                {
                    NatQUAVENIA.BDiscreteImage_Dispose(discreteImage);
                    // From here on every member returns its "not initialized" result instead of
                    // using the released handle.
                    discreteImage = -1;
                }
                // This runs inside the lock on every Dispose call, so the finalizer never releases
                // the handle a second time.
                GC.SuppressFinalize(this);
            }
            finally
            {
                rwl.ReleaseWriterLock();
            }
        }

        /// <summary>
        /// Finalizer for wrappers that were never disposed; it releases the native handle the same
        /// way Dispose does.
        /// </summary>
        ~BDiscreteImage()
        {
            rwl.AcquireWriterLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                // The -1 check keeps the finalizer from releasing a handle that Dispose already
                // released.
                if (discreteImage != -1)
                {
                    NatQUAVENIA.BDiscreteImage_Dispose(discreteImage);
                    discreteImage = -1;
                }
            }
            finally
            {
                rwl.ReleaseWriterLock();
            }
        }

        /// <summary>
        /// Loads an image tile defined by a zoom level and a tile index along with its overlay layers.
        /// </summary>
        /// <param name="image">The output image of type <see cref="System.Drawing.Bitmap"/>.</param>
        /// <param name="zoom">The zoom level defining the image subdivision (source size divided by 2 raised to the power of zoom).</param>
        /// <param name="x">The horizontal index of the image subdivision.</param>
        /// <param name="y">The vertical index of the image subdivision.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror LoadImageTile(out System.Drawing.Bitmap image, int zoom, int x, int y)
        {
            // Passes 3 as the attempt budget: up to three native attempts before an exception
            // reaches the caller.
            return LoadImageTile(out image, zoom, x, y, null, 3); // maxRetries=3
        }

        /// <summary>
        /// Loads an image tile defined by a zoom level and a tile index along with its overlay layers defined in the xml format.
        /// </summary>
        /// <param name="image">The output image of type <see cref="System.Drawing.Bitmap"/>.</param>
        /// <param name="zoom">The zoom level defining the image subdivision (source size divided by 2 raised to the power of zoom).</param>
        /// <param name="x">The horizontal index of the image subdivision.</param>
        /// <param name="y">The vertical index of the image subdivision.</param>
        /// <param name="overlay">A string specifying an xml with the overlay information (shapefiles and their rendering globalSettings) or null to request the discrete image without overlay.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror LoadImageTile(out System.Drawing.Bitmap image, int zoom, int x, int y, string overlay)
        {
            // Passes 3 as the attempt budget: up to three native attempts before an exception
            // reaches the caller.
            return LoadImageTile(out image, zoom, x, y, overlay, 3); // maxRetries=3
        }

        /// <summary>
        /// Retrying core behind the Bitmap tile overloads. Only exceptions are retried; a BLerror
        /// code from the native side is returned at once without a retry. Each retry recurses while
        /// still holding the reader lock, and ReaderWriterLock counts nested reader acquisitions.
        /// Each finally releases one count, so the lock is fully released once the outermost call
        /// returns.
        /// </summary>
        private BLerror LoadImageTile(out System.Drawing.Bitmap image, int zoom, int x, int y, string overlay, int maxRetries)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            // A new receiver is created for every attempt, so a retry never sees pixels left over
            // from a failed attempt.
            QUAVENIA.PrivateImageReceiver bimage = new QUAVENIA.PrivateImageReceiver();
            try
            {
                // The out parameter is set before the first return, so every early return hands
                // back null.
                image = null;
                // A released wrapper is reported as an error code, not an exception.
                if (discreteImage == -1) return BLerror.BL_ERROR_NOT_INITIALIZED;
                BLerror err = NatQUAVENIA.BDiscreteImage_LoadImageTile(discreteImage, bimage, zoom, x, y, overlay);
                if (err == BLerror.BL_SUCCESS)
                {
                    image = bimage.Bitmap;
                    // A success code with no bitmap in the receiver is reported as corrupted data,
                    // never as success with a null image.
                    if (image == null)
                        return BLerror.BL_ERROR_DATA_SOURCE_WAS_FOUND_CORRUPTED;
                }
                return err;
            }
            catch (Exception ex)
            {
                // With maxRetries 3 the call runs at most three times: 3, 2, then 1, which
                // rethrows.
                if (maxRetries > 1)
                {
                    BEventViewer.InternalNotifyEvent(BEventViewer.BLeventtype.BL_EVENT_TYPE_TRACE_DEBUG, BEventViewer.BLeventcode.BL_EVENT_CODE_GENERIC,
                        "Error in QUAVENIA. Retrying...\n" + ex.ToString());
                    // The retry reissues the same request; the out value comes only from the last
                    // attempt.
                    return LoadImageTile(out image, zoom, x, y, overlay, maxRetries - 1);
                }
                else
                {
                    BEventViewer.InternalNotifyEvent(BEventViewer.BLeventtype.BL_EVENT_TYPE_TRACE_DEBUG, BEventViewer.BLeventcode.BL_EVENT_CODE_GENERIC,
                        "Error in QUAVENIA. Throwing...\n" + ex.ToString());
                    // A bare throw rethrows the original exception with its stack trace intact.
                    throw;
                }
            }
            finally
            {
                // The receiver is cleared after the bitmap reference has been taken. Its internal
                // state is reset on every path, including early returns and exceptions.
                bimage.Clear();
                // This releases one reader count, the one taken by this call level.
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Loads an image tile defined by a zoom level and a tile index along with its overlay layers.
        /// </summary>
        /// <param name="image">The output image of type <see cref="System.Windows.Media.Imaging.BitmapSource"/>.</param>
        /// <param name="zoom">The zoom level defining the image subdivision (source size divided by 2 raised to the power of zoom).</param>
        /// <param name="x">The horizontal index of the image subdivision.</param>
        /// <param name="y">The vertical index of the image subdivision.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror LoadImageTile(out BitmapSource image, int zoom, int x, int y)
        {
            // Passes 3 as the attempt budget: up to three native attempts before an exception
            // reaches the caller.
            return LoadImageTile(out image, zoom, x, y, null, 3); // maxRetries=3
        }

        /// <summary>
        /// Loads an image tile defined by a zoom level and a tile index along with its overlay layers defined in the xml format.
        /// </summary>
        /// <param name="image">The output image of type <see cref="System.Windows.Media.Imaging.BitmapSource"/>.</param>
        /// <param name="zoom">The zoom level defining the image subdivision (source size divided by 2 raised to the power of zoom).</param>
        /// <param name="x">The horizontal index of the image subdivision.</param>
        /// <param name="y">The vertical index of the image subdivision.</param>
        /// <param name="overlay">A string specifying an xml with the overlay information (shapefiles and their rendering globalSettings) or null to request the discrete image without overlay.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror LoadImageTile(out BitmapSource image, int zoom, int x, int y, string overlay)
        {
            // Passes 3 as the attempt budget: up to three native attempts before an exception
            // reaches the caller.
            return LoadImageTile(out image, zoom, x, y, overlay, 3); // maxRetries=3
        }

        /// <summary>
        /// Same retry scheme as the Bitmap version. The receiver's bitmap is converted to a
        /// BitmapSource before the receiver is cleared in finally.
        /// </summary>
        private BLerror LoadImageTile(out BitmapSource bmpSource, int zoom, int x, int y, string overlay, int maxRetries)
        {
            // Set before the lock is taken, so the out value is null on every early return.
            bmpSource = null;
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            QUAVENIA.PrivateImageReceiver bimage = new QUAVENIA.PrivateImageReceiver();
            try
            {
                if (discreteImage == -1) return BLerror.BL_ERROR_NOT_INITIALIZED;
                BLerror err = NatQUAVENIA.BDiscreteImage_LoadImageTile(discreteImage, bimage, zoom, x, y, overlay);
                if (err == BLerror.BL_SUCCESS)
                {
                    // The conversion happens inside the try, so a failing conversion counts as an
                    // exception and is retried like a native failure.
                    bmpSource = Bitmap2BitmapSource.GetBitmapSource(bimage.Bitmap);
                    // A failed conversion is reported as corrupted data, never as success with a
                    // null image.
                    if (bmpSource == null) return BLerror.BL_ERROR_DATA_SOURCE_WAS_FOUND_CORRUPTED;
                }
                return err;
            }
            catch (Exception ex)
            {
                if (maxRetries > 1)
                {
                    BEventViewer.InternalNotifyEvent(BEventViewer.BLeventtype.BL_EVENT_TYPE_TRACE_DEBUG, BEventViewer.BLeventcode.BL_EVENT_CODE_GENERIC,
                        "Error in QUAVENIA. Retrying...\n" + ex.ToString());
                    // The retry reissues the same request with one fewer attempt left.
                    return LoadImageTile(out bmpSource, zoom, x, y, overlay, maxRetries - 1);
                }
                else
                {
                    BEventViewer.InternalNotifyEvent(BEventViewer.BLeventtype.BL_EVENT_TYPE_TRACE_DEBUG, BEventViewer.BLeventcode.BL_EVENT_CODE_GENERIC,
                        "Error in QUAVENIA. Throwing...\n" + ex.ToString());
                    throw;
                }
            }
            finally
            {
                bimage.Clear();
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Loads the (oriented) image thumbnail.
        /// </summary>
        /// <param name="image">The output image of type <see cref="System.Drawing.Bitmap"/>.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror LoadThumbnail(out System.Drawing.Bitmap image)
        {
            // Passes 3 as the attempt budget: up to three native attempts before an exception
            // reaches the caller.
            return LoadThumbnail(out image, 3); // maxRetries=3
        }

        /// <summary>
        /// Loads the (oriented) image thumbnail.
        /// </summary>
        /// <param name="image">The output image of type <see cref="System.Windows.Media.Imaging.BitmapSource"/>.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror LoadThumbnail(out BitmapSource image)
        {
            // Any failure, including a released wrapper or corrupted data, is reported here as
            // BL_ERROR_NOT_FOUND, so the specific native code is not passed on.
            System.Drawing.Bitmap tmpBmp;
            BLerror err = LoadThumbnail(out tmpBmp, 3); // maxRetries=3
            if (err == BLerror.BL_SUCCESS && tmpBmp != null)
            {
                // The conversion result is not checked, so success can come with whatever
                // GetBitmapSource returns.
                image = Bitmap2BitmapSource.GetBitmapSource(tmpBmp);
                return BLerror.BL_SUCCESS;
            }
            image = null;
            return BLerror.BL_ERROR_NOT_FOUND;
        }

        /// <summary>
        /// Retrying core for thumbnails. Native error codes return at once, and only exceptions are
        /// retried, while the reader lock is held.
        /// </summary>
        private BLerror LoadThumbnail(out System.Drawing.Bitmap image, int maxRetries)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            QUAVENIA.PrivateImageReceiver bimage = new QUAVENIA.PrivateImageReceiver();
            try
            {
                image = null;
                if (discreteImage == -1) return BLerror.BL_ERROR_NOT_INITIALIZED;
                BLerror err = NatQUAVENIA.BDiscreteImage_LoadThumbnail(discreteImage, bimage);
                if (err == BLerror.BL_SUCCESS)
                {
                    // The bitmap reference is taken before finally clears the receiver.
                    image = bimage.Bitmap;
                    // A success code with no bitmap is reported as corrupted data.
                    if (image == null) return BLerror.BL_ERROR_DATA_SOURCE_WAS_FOUND_CORRUPTED;
                }
                return err;
            }
            catch (Exception ex)
            {
                if (maxRetries > 1)
                {
                    BEventViewer.InternalNotifyEvent(BEventViewer.BLeventtype.BL_EVENT_TYPE_TRACE_DEBUG, BEventViewer.BLeventcode.BL_EVENT_CODE_GENERIC,
                        "Error in QUAVENIA. Retrying...\n" + ex.ToString());
                    // Retries with one fewer attempt; the last attempt rethrows.
                    return LoadThumbnail(out image, maxRetries - 1);
                }
                else
                {
                    BEventViewer.InternalNotifyEvent(BEventViewer.BLeventtype.BL_EVENT_TYPE_TRACE_DEBUG, BEventViewer.BLeventcode.BL_EVENT_CODE_GENERIC,
                        "Error in QUAVENIA. Throwing...\n" + ex.ToString());
                    throw;
                }
            }
            finally
            {
                bimage.Clear();
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// BitmapSource variant with an explicit attempt budget. Like the public overload, it folds
        /// every failure into BL_ERROR_NOT_FOUND.
        /// </summary>
        private BLerror LoadThumbnail(out BitmapSource image, int maxRetries)
        {
            System.Drawing.Bitmap tmpBmp;
            BLerror err = LoadThumbnail(out tmpBmp, maxRetries);
            if (err == BLerror.BL_SUCCESS && tmpBmp != null)
            {
                image = Bitmap2BitmapSource.GetBitmapSource(tmpBmp);
                return BLerror.BL_SUCCESS;
            }
            image = null;
            return BLerror.BL_ERROR_NOT_FOUND;
        }

        /// <summary>
        /// Loads the (native) image area given at the image center with specified width, height, zoom level and overlay layers, with an optional overlay defined in the xml format.
        /// </summary>
        /// <param name="image">The output image of type <see cref="System.Drawing.Bitmap"/>.</param>
        /// <param name="x">The horizontal component of the geographic coordinate specifying the image center.</param>
        /// <param name="y">The vertical component of the geographic coordinate specifying the image center.</param>
        /// <param name="crs">The coordinate system <paramref name="x"/> and <paramref name="y"/> are expressed in..</param>
        /// <param name="width">The width of the area to be loaded.</param>
        /// <param name="height">The height of the area to be loaded.</param>
        /// <param name="zoom">The subsampling level to apply (0 for original resoultion).</param>
        /// <param name="overlay">An optional string defining an XML with the overlay layers information (shapefiles and their rendering globalSettings) or null to request the image area without overlay.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror LoadImageArea(out System.Drawing.Bitmap image, double x, double y, string crs,
            int width, int height, int zoom, string overlay)
        {
            // No retry here: an exception from the native call propagates after the reader lock is
            // released.
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                // Null unless the native call succeeds.
                image = null;
                if (discreteImage == -1) return BLerror.BL_ERROR_NOT_INITIALIZED;
                // The receiver line buffer is sized width + 1 and is filled by the native side.
                QUAVENIA.PrivateBImage bimage = new QUAVENIA.PrivateBImage(width + 1);
                BLerror err = BLerror.BL_ERROR_UNSPECIFIED;
                // The lock on the local receiver is private to this call; the buffer is shared
                // with native code only through the pinned pointer.
                lock (bimage)
                {
                    // fixed pins the managed line buffer so the GC cannot move it while native
                    // code writes through linePtr. The pointer is only valid inside this block, so
                    // the native call must stay here.
                    fixed (byte* data = bimage.line)
                    {
                        // The false argument creates the pointer wrapper without taking ownership
                        // of the pinned buffer.
                        bimage.linePtr = new SWIGTYPE_p_unsigned_char(new IntPtr(data), false);
                        err = NatQUAVENIA.BDiscreteImage_LoadImageArea(discreteImage, bimage, x, y, crs, width, height, zoom, overlay);
                    }
                }
                // Even on success the bitmap from the receiver is returned unchecked and may be
                // null. The BitmapSource overload treats null as not found.
                if (err == BLerror.BL_SUCCESS)
                    image = bimage.bitmap;
                return err;
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Loads the (native) image area given at the image center with specified width, height, zoom level and overlay layers, with an optional overlay defined in the xml format.
        /// </summary>
        /// <param name="image">The output image of type <see cref="System.Windows.Media.Imaging.BitmapSource"/>.</param>
        /// <param name="x">The horizontal component of the geographic coordinate specifying the image center.</param>
        /// <param name="y">The vertical component of the geographic coordinate specifying the image center.</param>
        /// <param name="crs">The coordinate system <paramref name="x"/> and <paramref name="y"/> are expressed in..</param>
        /// <param name="width">The width of the area to be loaded.</param>
        /// <param name="height">The height of the area to be loaded.</param>
        /// <param name="zoom">The subsampling level to apply (0 for original resoultion).</param>
        /// <param name="overlay">An optional string defining an XML with the overlay layers information (shapefiles and their rendering globalSettings) or null to request the image area without overlay.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror LoadImageArea(out BitmapSource image, double x, double y, string crs,
            int width, int height, int zoom, string overlay)
        {
            System.Drawing.Bitmap tmpBmp;
            // Any failure of the Bitmap overload, including a null bitmap on success, comes back
            // as BL_ERROR_NOT_FOUND.
            BLerror err = LoadImageArea(out tmpBmp, x, y, crs, width, height, zoom, overlay);
            if (err == BLerror.BL_SUCCESS && tmpBmp != null)
            {
                image = Bitmap2BitmapSource.GetBitmapSource(tmpBmp);
                return BLerror.BL_SUCCESS;
            }
            image = null;
            return BLerror.BL_ERROR_NOT_FOUND;
        }

        /// <summary>
        /// Loads metadata of previously loaded tile.
        /// </summary>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror LoadMetadata()
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                if (discreteImage == -1) return BLerror.BL_ERROR_NOT_INITIALIZED;
                // The native result is returned unchanged.
                return NatQUAVENIA.BDiscreteImage_LoadMetadata(discreteImage);
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Gets the properties of the image.
        /// </summary>
        /// <remarks>
        /// The callee has a responsibility for allocating and free memory used by the callback implementation <paramref name="attributesReceiver"/>.
        /// </remarks>
        /// <param name="attributesReceiver">An object of the custom type <see cref="CALTALOR.BAttributesReceiver"/> with the properties of the data displayed through successive PutAttribute callbacks.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror GetDataInformation(BAttributesReceiver attributesReceiver)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                if (discreteImage == -1) return BLerror.BL_ERROR_NOT_INITIALIZED;
                // The caller's receiver is wrapped for the native callbacks. The PutAttribute
                // calls arrive during this call, while the reader lock is held.
                return NatQUAVENIA.BDiscreteImage_GetDataInformation(discreteImage, new QUAVENIA.PrivateAttributesReceiver(attributesReceiver));
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Transforms points from/to location coordinates into/from image pixel coordinates.
        /// </summary>
        /// <remarks>
        /// The transformation must be for a discrete image. Make sure you have discrete image data on <paramref name="points"/> to be transformed.
        /// </remarks>
        /// <param name="points">The input/output points. The input are pairs of location coordinates or pair of image pixel coordinates, depending on <paramref name="direction"/>.</param>
        /// <param name="direction">The direction of the transformation.</param>
        /// <param name="crs">Spatial reference system or geographic coordinate system.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror TransformPoints(double[] points, BLtransformationDirection direction, string crs)
        {
            return TransformPoints(points, direction, crs, 3); // maxRetries=3
        }

        /// <summary>
        /// Retrying core of TransformPoints. points is read and written in place; its length is the
        /// number of doubles, so coordinate pairs take two entries.
        /// </summary>
        private BLerror TransformPoints(double[] points, BLtransformationDirection direction, string crs, int maxRetries)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            // Tracks whether any batch reported BL_ERROR_NOT_ACCURATE. Such batches are still
            // used, and only the final code reflects it.
            bool onlyAccurate = true;
            try
            {
                // An empty array skips the loop and returns BL_SUCCESS with nothing changed.
                if (discreteImage == -1) return BLerror.BL_ERROR_NOT_INITIALIZED;
                // Results are collected in a separate buffer and copied into points only after
                // every batch succeeds. A failure or retry therefore always restarts from the
                // caller's original values.
                double[] output = new double[points.Length];
                int offset = 0;
                QUAVENIA.PrivateDoubleArrayReceiver receiver = new QUAVENIA.PrivateDoubleArrayReceiver();
                QUAVENIA.PrivateAttributesReceiver attributesReceiver = new QUAVENIA.PrivateAttributesReceiver(receiver);
                while (offset < points.Length)
                {
                    // Values are sent at most 100 at a time; for example, 250 doubles go out as
                    // batches of 100, 100 and 50.
                    int num = Math.Min(100, points.Length - offset);
                    string data = "";
                    // Each value is formatted with the invariant culture and followed by ';'. For
                    // example, 1.5 and 2 become "1.5;2;", and the decimal separator is a dot
                    // whatever the thread culture.
                    for (int i = 0; i < num; i++) data += points[offset + i].ToString(System.Globalization.CultureInfo.InvariantCulture) + ";";
                    // The shared receiver is emptied before each batch so its array holds only
                    // this batch's results.
                    receiver.Clear();
                    BLerror err = NatQUAVENIA.BDiscreteImage_TransformPoints(discreteImage, attributesReceiver, data, ConvertBLtransformationDirection(direction), crs);
                    // BL_ERROR_NOT_ACCURATE is the only error that lets the loop continue; any
                    // other code returns at once and leaves points unchanged.
                    if (err != BLerror.BL_SUCCESS)
                        if (err == BLerror.BL_ERROR_NOT_ACCURATE)
                            onlyAccurate = false;
                        else
                            return err;
                    // Each batch must return exactly as many values as it sent, or the whole call
                    // fails with BL_ERROR_CRITICAL_ERROR and points unchanged.
                    if (receiver.DoubleArray.Length != num) return BLerror.BL_ERROR_CRITICAL_ERROR;
                    for (int i = 0; i < num; i++) output[offset + i] = receiver.DoubleArray[i];
                    offset += num;
                }
                // The only write to the caller's array. It happens after all batches have been
                // checked.
                Array.Copy(output, points, output.Length);
                if (onlyAccurate) return BLerror.BL_SUCCESS;
                // All values were transformed, but at least one batch was flagged as inaccurate.
                return BLerror.BL_ERROR_NOT_ACCURATE;
            }
            catch (Exception ex)
            {
                if (maxRetries > 1)
                {
                    BEventViewer.InternalNotifyEvent(BEventViewer.BLeventtype.BL_EVENT_TYPE_TRACE_DEBUG, BEventViewer.BLeventcode.BL_EVENT_CODE_GENERIC,
                        "Error in QUAVENIA. Retrying...\n" + ex.ToString());
                    // The retry uses the untouched input, since points is written only after full
                    // success.
                    return TransformPoints(points, direction, crs, maxRetries - 1);
                }
                else
                {
                    BEventViewer.InternalNotifyEvent(BEventViewer.BLeventtype.BL_EVENT_TYPE_TRACE_DEBUG, BEventViewer.BLeventcode.BL_EVENT_CODE_GENERIC,
                        "Error in QUAVENIA. Throwing...\n" + ex.ToString());
                    throw;
                }
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Calculate the area of the polygon given by the specified points.
        /// </summary>
        /// <param name="area">The output area value.</param>
        /// <param name="points">The location coordinates of the points defining the polygon.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror CalculateArea(out double area, double[] points)
        {
            // Area is NaN when the wrapper has been released.
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                if (discreteImage == -1) { area = Double.NaN; return BLerror.BL_ERROR_NOT_INITIALIZED; }
                double[] myArea = new double[1];
                BLerror err;
                // Both arrays are pinned so native code can read the points and write the single
                // result through raw pointers. points.Length is passed as the number of doubles,
                // not of coordinate pairs.
                lock (points)
                lock (myArea)
                    fixed (double* areaPtr = myArea)
                    fixed (double* pointsPtr = points)
                    {
                        // The false argument creates the pointer wrappers without ownership of the
                        // pinned managed memory.
                        err = NatQUAVENIA.BDiscreteImage_CalculateArea(discreteImage, new SWIGTYPE_p_double(new IntPtr(areaPtr), false), points.Length, new SWIGTYPE_p_double(new IntPtr(pointsPtr), false));
                    }
                // The result is read after the pins are released; it is copied out even when err
                // is not success.
                area = myArea[0];
                return err;
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Calculate the length of the polyline given by the specified points.
        /// </summary>
        /// <param name="length">The output length value.</param>
        /// <param name="points">The location coordinates of the points defining the polyline.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror CalculateLength(out double length, double[] points)
        {
            // Length is NaN when the wrapper has been released.
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                if (discreteImage == -1) { length = Double.NaN; return BLerror.BL_ERROR_NOT_INITIALIZED; }
                double[] myLength = new double[1];
                BLerror err;
                // The input and the one-element output are pinned for the native call; the count
                // passed is the number of doubles.
                lock (points)
                lock (myLength)
                    fixed (double* lengthPtr = myLength)
                    fixed (double* pointsPtr = points)
                    {
                        err = NatQUAVENIA.BDiscreteImage_CalculateLength(discreteImage, new SWIGTYPE_p_double(new IntPtr(lengthPtr), false), points.Length, new SWIGTYPE_p_double(new IntPtr(pointsPtr), false));
                    }
                // Copied out whatever err is, so the caller must check the returned code first.
                length = myLength[0];
                return err;
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Calculates the height (in meters) of the segment given by the points (x1,y1) and (x2,y2).
        /// </summary>
        /// <param name="height">The output height value.</param>
        /// <param name="x1">The horizontal component of the first point.</param>
        /// <param name="y1">The vertical component of the first point.</param>
        /// <param name="x2">The horizontal component of the second point.</param>
        /// <param name="y2">The vertical component of the second point.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror CalculateHeight(out double height, double x1, double y1, double x2, double y2)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                // Height is NaN when the wrapper has been released.
                if (discreteImage == -1) { height = Double.NaN; return BLerror.BL_ERROR_NOT_INITIALIZED; }
                double[] myHeight = new double[1];
                BLerror err;
                // The one-element array gives the native side a pinned double to write the result
                // into.
                lock (myHeight)
                    fixed (double* heightPtr = myHeight)
                    {
                        err = NatQUAVENIA.BDiscreteImage_CalculateHeight(discreteImage, new SWIGTYPE_p_double(new IntPtr(heightPtr), false), x1, y1, x2, y2);
                    }
                // Copied out whatever err is, so the caller must check the returned code first.
                height = myHeight[0];
                return err;
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Calculates the bearing (in degrees) of the segment given by the points (x1,y1) and (x2,y2).
        /// </summary>
        /// <param name="bearing">The output bearing value.</param>
        /// <param name="x1">The horizontal component of the first point.</param>
        /// <param name="y1">The vertical component of the first point.</param>
        /// <param name="x2">The horizontal component of the second point.</param>
        /// <param name="y2">The vertical component of the second point.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror CalculateBearing(out double bearing, double x1, double y1, double x2, double y2)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                // Bearing is NaN when the wrapper has been released.
                if (discreteImage == -1) { bearing = Double.NaN; return BLerror.BL_ERROR_NOT_INITIALIZED; }
                double[] myBearing = new double[1];
                BLerror err;
                // The one-element array gives the native side a pinned double to write the result
                // into.
                lock (myBearing)
                    fixed (double* bearingPtr = myBearing)
                    {
                        err = NatQUAVENIA.BDiscreteImage_CalculateBearing(discreteImage, new SWIGTYPE_p_double(new IntPtr(bearingPtr), false), x1, y1, x2, y2);
                    }
                // Copied out whatever err is, so the caller must check the returned code first.
                bearing = myBearing[0];
                return err;
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Calculates the elevation (in meters) of a point given by its coordinates considering a DEM as reference.
        /// </summary>
        /// <param name="height">The output height value.</param>
        /// <param name="x">The horizontal component of the point.</param>
        /// <param name="y">The vertical component of the point.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror CalculateElevation(out double height, double x, double y)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                // Height is NaN when the wrapper has been released.
                if (discreteImage == -1) { height = Double.NaN; return BLerror.BL_ERROR_NOT_INITIALIZED; }
                double[] myHeight = new double[1];
                BLerror err;
                // The one-element array gives the native side a pinned double to write the result
                // into.
                lock (myHeight)
                    fixed (double* heightPtr = myHeight)
                    {
                        err = NatQUAVENIA.BDiscreteImage_CalculateElevation(discreteImage, new SWIGTYPE_p_double(new IntPtr(heightPtr), false), x, y);
                    }
                // Copied out whatever err is, so the caller must check the returned code first.
                height = myHeight[0];
                return err;
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Calculates the height of a measuring point through the measuring angle.
        /// </summary>
        /// <param name="angle">The output height value.</param>
        /// <param name="x">The horizontal component of the point.</param>
        /// <param name="y">The vertical component of the point.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror CalculateHeightMeasuringAngle(out double angle, double x, double y)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                // The out value is NaN when the wrapper has been released.
                if (discreteImage == -1) { angle = Double.NaN; return BLerror.BL_ERROR_NOT_INITIALIZED; }
                double[] myAngle = new double[1];
                BLerror err;
                // The one-element array gives the native side a pinned double to write the result
                // into.
                lock (myAngle)
                    fixed (double* anglePtr = myAngle)
                    {
                        err = NatQUAVENIA.BDiscreteImage_CalculateHeightMeasuringAngle(discreteImage, new SWIGTYPE_p_double(new IntPtr(anglePtr), false), x, y);
                    }
                // Copied out whatever err is, so the caller must check the returned code first.
                angle = myAngle[0];
                return err;
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Calculates the ground length between two pixels and the 2D polyline defined by the sequence of pixels between the first and second pixel.
        /// </summary>
        /// <param name="lengthInMeters">The output length value in meters.</param>
        /// <param name="pointsArray">A "double" array {x1, y1, x2, y2, ...} with all the pixels from the inix, iniy and dstx, dsty points.</param>
        /// <param name="inix">The horizontal component of the start pixel.</param>
        /// <param name="iniy">The vertical component of the start pixel.</param>
        /// <param name="dstx">The horizontal component of the end pixel.</param>
        /// <param name="dsty">The vertical component of the end pixel.</param>
        /// <returns>If the operation is successful, BL_SUCCESS; otherwise an error type.</returns>
        public unsafe BLerror CalculateGroundLength(out double lengthInMeters, out double[] pointsArray, double inix, double iniy,
            double dstx, double dsty)
        {
            rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
            try
            {
                // A released wrapper yields NaN and a null array, not an empty array.
                if (discreteImage == -1) { lengthInMeters = Double.NaN; pointsArray = null; return BLerror.BL_ERROR_NOT_INITIALIZED; }
                double[] mylengthInMeters = new double[1];
                // Receives the number of points from the native side, counted in pairs.
                int[] myarrayLen = new int[1];
                // Fixed native output capacity of 22 doubles for the pixel polyline.
                double[] mypointsArray = new double[22];
                BLerror err;
                // All three output buffers stay pinned for the duration of the native call.
                lock (mypointsArray)
                lock (myarrayLen)
                lock (mylengthInMeters)
                    fixed (double* lengthInMetersPtr = mylengthInMeters)
                    fixed (int* arrayLenPtr = myarrayLen)
                    fixed (double* pointsArrayPtr = mypointsArray)
                    {
                        err = NatQUAVENIA.BDiscreteImage_CalculateGroundLength(discreteImage, new SWIGTYPE_p_double(new IntPtr(lengthInMetersPtr), false), new SWIGTYPE_p_int(new IntPtr(arrayLenPtr), false), new SWIGTYPE_p_double(new IntPtr(pointsArrayPtr), false), inix, iniy, dstx, dsty);
                    }
                lengthInMeters = mylengthInMeters[0];
                // The native count is in pairs, so 2 * count doubles are copied; for example, a
                // count of 5 copies 10 values. The copy happens even when err is not success.
                pointsArray = new double[2 * myarrayLen[0]];
                for (int i = 0; i < pointsArray.Length; i++)
                    pointsArray[i] = mypointsArray[i];
                return err;
            }
            finally
            {
                rwl.ReleaseReaderLock();
            }
        }

        /// <summary>
        /// Returns the unique identifier of the discrete image
        /// </summary>
        public string ID
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper yields an empty string, not null.
                    if (discreteImage == -1) return string.Empty;
                    return NatQUAVENIA.BDiscreteImage_GetId(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the original image format.
        /// </summary>
        public string LibCode
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return string.Empty;
                    return NatQUAVENIA.BDiscreteImage_GetLibCode(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the original image format as a four-char string.
        /// </summary>
        public string LibCodeExtension
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return string.Empty;
                    // The native value is returned as is; the four-character form is not checked
                    // here.
                    return NatQUAVENIA.BDiscreteImage_GetLibCodeExtension(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the latitude that belongs to the center of the discrete image.
        /// </summary>
        public double CenterLat
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetCenterLat(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the longitude that belongs to the center of the discrete image.
        /// </summary>
        public double CenterLon
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetCenterLon(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the QuadTree key for the current discrete image.
        /// The key has the following format: DirectoryName || ServerName || ProjectName || ImageName (same as Self-explanatory IDentifier)
        /// </summary>
        public string QTreeKey
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper yields an empty string, not null.
                    if (discreteImage == -1) return string.Empty;
                    return NatQUAVENIA.BDiscreteImage_GetQTreeKey(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the ground sample distance of the image.
        /// </summary>
        public double GSD
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetGSD(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the orientation of the image.
        /// </summary>
        public BLorientation Orientation
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper reports BL_ORIENTATION_ANY rather than a specific
                    // orientation.
                    if (discreteImage == -1) return BLorientation.BL_ORIENTATION_ANY;
                    return NatQUAVENIA.BDiscreteImage_GetOrientation(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the discrete image date.
        /// </summary>
        public string Date
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return string.Empty;
                    return NatQUAVENIA.BDiscreteImage_GetDate(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the discrete image height.
        /// </summary>
        public int ImageRows
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // Int32.MinValue marks a released wrapper, as opposed to a real row count.
                    if (discreteImage == -1) return Int32.MinValue;
                    return NatQUAVENIA.BDiscreteImage_GetImageRows(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the discrete image width.
        /// </summary>
        public int ImageCols
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // Int32.MinValue marks a released wrapper, as opposed to a real column count.
                    if (discreteImage == -1) return Int32.MinValue;
                    return NatQUAVENIA.BDiscreteImage_GetImageCols(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the horizontal component of the upper left corner of the discrete image footprint.
        /// </summary>
        public double ULx
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // NaN marks a released wrapper for all footprint corners.
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetULx(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the vertical component of the upper left corner of the discrete image footprint.
        /// </summary>
        public double ULy
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetULy(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the horizontal component of the upper right corner of the discrete image footprint.
        /// </summary>
        public double URx
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetURx(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the vertical component of the upper right corner of the discrete image footprint.
        /// </summary>
        public double URy
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetURy(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the horizontal component of the lower left corner of the discrete image footprint.
        /// </summary>
        public double LLx
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetLLx(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the vertical component of the lower left corner of the discrete image footprint.
        /// </summary>
        public double LLy
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetLLy(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the horizontal component of the lower right corner of the discrete image footprint.
        /// </summary>
        public double LRx
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetLRx(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the vertical component of the lower right corner of the discrete image footprint.
        /// </summary>
        public double LRy
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetLRy(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the horizontal component of the camera position.
        /// </summary>
        public double CameraLat
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // NaN marks a released wrapper for all camera and metadata doubles that
                    // follow.
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetCameraLat(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the vertical component of the camera position.
        /// </summary>
        public double CameraLon
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetCameraLon(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the bearing of the camera when the discrete image has been shot.
        /// </summary>
        public double Bearing
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetBearing(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the roll angle (in degrees) of the camera when the discrete image has been shot.
        /// </summary>
        public double Roll
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetRoll(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the declination of the camera when the discrete image has been shot.
        /// </summary>
        public double Declin
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetDeclin(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the height of the camera when the discrete image has been shot.
        /// </summary>
        public double Alt
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetAlt(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the zenith angle of the camera when the discrete image has been shot.
        /// </summary>
        public double Elevation
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetElevation(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the horizontal component of the focal plane position.
        /// </summary>
        public double FPx
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetFPx(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the vertical component of the focal plane position.
        /// </summary>
        public double FPy
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetFPy(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the focal distance in millimeters of the camera when the discrete image has been shot.
        /// </summary>
        public double FocalLen
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetFocalLen(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the first radial distortion parameter of the camera when the discrete image has been shot.
        /// </summary>
        public double K1
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetK1(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the second radial distortion parameter of the camera when the discrete image has been shot.
        /// </summary>
        public double K2
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetK2(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the third radial distortion parameter of the camera when the discrete image has been shot.
        /// </summary>
        public double K3
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetK3(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the horizontal component of the principal point.
        /// </summary>
        public double PPx
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetPPx(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the vertical component of the principal point.
        /// </summary>
        public double PPy
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetPPy(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the omega angle of the camera when the discrete image has been shot.
        /// </summary>
        public double Omega
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetOmega(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the phi angle of the camera when the discrete image has been shot.
        /// </summary>
        public double Phi
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetPhi(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the kappa angle of the camera when the discrete image has been shot.
        /// </summary>
        public double Kappa
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetKappa(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 0 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext0
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt0(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 1 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext1
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt1(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 2 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext2
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt2(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 3 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext3
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt3(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 4 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext4
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt4(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 5 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext5
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt5(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 6 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext6
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt6(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 7 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext7
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt7(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the additional exif parameter 8 of the camera when the discrete image has been shot.
        /// </summary>
        public double Ext8
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetExt8(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the flight identity.
        /// </summary>
        public int PFLID
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // Int32.MinValue marks a released wrapper for the flight integers that follow.
                    if (discreteImage == -1) return Int32.MinValue;
                    return NatQUAVENIA.BDiscreteImage_GetPFLID(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the nominal horizontal accuracy of position.
        /// </summary>
        public int PFLHCOV
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Int32.MinValue;
                    return NatQUAVENIA.BDiscreteImage_GetPFLHCOV(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the nominal vertical accuracy of position.
        /// </summary>
        public int PFLVCOV
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Int32.MinValue;
                    return NatQUAVENIA.BDiscreteImage_GetPFLVCOV(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the interval for auto adjacent images in the same flight.
        /// </summary>
        public int PFLINTVL
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Int32.MinValue;
                    return NatQUAVENIA.BDiscreteImage_GetPFLINTVL(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the root mean square error along the x axis.
        /// </summary>
        public double RMSx
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetRMSx(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the root mean square error along the y axis.
        /// </summary>
        public double RMSy
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetRMSy(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the root mean square error along the z axis.
        /// </summary>
        public double RMSz
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetRMSz(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the root mean square error of omega angle.
        /// </summary>
        public double RMSo
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetRMSo(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the root mean square error of phi angle.
        /// </summary>
        public double RMSp
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetRMSp(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the root mean square error of kappa angle.
        /// </summary>
        public double RMSk
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetRMSk(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the horizontal component of the selected pixel position.
        /// </summary>
        /// <remarks>
        /// This property is deprecated since SDK 2.4. TransformPoints function should be used instead.
        /// </remarks>
        public double SelectedPixelX
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // Pixel positions are NaN when the wrapper has been released.
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetSelectedPixelX(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the vertical component of the selected pixel position.
        /// </summary>
        /// <remarks>
        /// This property is deprecated since SDK 2.4. TransformPoints function should be used instead.
        /// </remarks>
        public double SelectedPixelY
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    if (discreteImage == -1) return Double.NaN;
                    return NatQUAVENIA.BDiscreteImage_GetSelectedPixelY(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns an enteger value with other image parameters denoted as 0 or 1 values in the corresponding bit field.
        /// </summary>
        public int FLAGS
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper reports 0, which is the same as all flag bits being
                    // clear.
                    if (discreteImage == -1) return 0;
                    return NatQUAVENIA.BDiscreteImage_GetFLAGS(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Returns the name of the image.
        /// </summary>
        public string ImageNameOrg
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper yields an empty string.
                    if (discreteImage == -1) return "";
                    return NatQUAVENIA.BDiscreteImage_GetImageNameOrg(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Gets the utm zone or -1 for invalid utm zone.
        /// </summary>
        public int UtmZone
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper reports 0.
                    if (discreteImage == -1) return 0;
                    return NatQUAVENIA.BDiscreteImage_GetUtmZone(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Gets the utm north.
        /// </summary>
        public bool UtmNorth
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper reports false, the same value as a southern zone.
                    if (discreteImage == -1) return false;
                    return NatQUAVENIA.BDiscreteImage_GetUtmNorth(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Gets the flight line version.
        /// </summary>
        public int FlightLine
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper reports 0.
                    if (discreteImage == -1) return 0;
                    return NatQUAVENIA.BDiscreteImage_GetFlightLine(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Gets the shoot identifier.
        /// </summary>
        public int ShootId
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper reports 0.
                    if (discreteImage == -1) return 0;
                    return NatQUAVENIA.BDiscreteImage_GetShootId(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Gets the camera side.
        /// </summary>
        public char Camera
        {
            get
            {
                rwl.AcquireReaderLock(60000); // wait a maximum timeout of 60 seconds
                try
                {
                    // A released wrapper reports the character '0', not the null character.
                    if (discreteImage == -1) return '0';
                return NatQUAVENIA.BDiscreteImage_GetCamera(discreteImage);
                }
                finally
                {
                    rwl.ReleaseReaderLock();
                }
            }
        }
    }
}
