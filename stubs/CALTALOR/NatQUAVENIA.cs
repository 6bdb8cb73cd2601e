// Stand-in for CALTALOR.NatQUAVENIA of the imaging SDK, which can't be had: the entry points into
// the native engine, here forwarded to the plain C# engine (QuaveniaEngine.cs,
// DiscreteImageModel.cs). A handle names a discrete image of the engine.
using System;
using System.Globalization;

namespace CALTALOR
{
    /// <summary>
    /// Every call finds the engine's image model for the handle through QuaveniaEngine.Image, which
    /// throws KeyNotFoundException for a handle that was never opened or is already gone. Clone
    /// adds one reference and Dispose drops one; at zero the model is forgotten, so each Clone
    /// needs a matching Dispose. The measures write the engine's value through the pointer wrappers
    /// whatever the error code, then return that code. TransformPoints parses its values with the
    /// invariant culture and sends them back in place only on success or BL_ERROR_NOT_ACCURATE.
    /// </summary>
    public static class NatQUAVENIA
    {
        public static string GetCurrentVersion()
        {
            return "stand-in " + typeof(NatQUAVENIA).Assembly.GetName().Version;
        }

        #region BDiscreteImage

        public static void BDiscreteImage_Clone(int discreteImage)
        {
            QuaveniaEngine.AddReference(discreteImage);
        }

        public static void BDiscreteImage_Dispose(int discreteImage)
        {
            QuaveniaEngine.Release(discreteImage);
        }

        public static BLerror BDiscreteImage_LoadImageTile(int discreteImage, QUAVENIA.PrivateImageReceiver image, int zoom, int x, int y, string overlay)
        {
            image.Bitmap = QuaveniaEngine.Image(discreteImage).DrawTile(zoom, x, y, overlay);
            return image.Bitmap == null ? BLerror.BL_ERROR_NOT_FOUND : BLerror.BL_SUCCESS;
        }

        public static BLerror BDiscreteImage_LoadThumbnail(int discreteImage, QUAVENIA.PrivateImageReceiver image)
        {
            image.Bitmap = QuaveniaEngine.Image(discreteImage).DrawThumbnail();
            return BLerror.BL_SUCCESS;
        }

        public static BLerror BDiscreteImage_LoadImageArea(int discreteImage, QUAVENIA.PrivateBImage image, double x, double y, string crs,
            int width, int height, int zoom, string overlay)
        {
            return QuaveniaEngine.Image(discreteImage).DrawArea(out image.bitmap, x, y, crs, width, height, zoom, overlay);
        }

        public static BLerror BDiscreteImage_LoadMetadata(int discreteImage)
        {
            // The engine builds an image's metadata with the image.
            QuaveniaEngine.Image(discreteImage);
            return BLerror.BL_SUCCESS;
        }

        public static BLerror BDiscreteImage_GetDataInformation(int discreteImage, QUAVENIA.PrivateAttributesReceiver receiver)
        {
            QuaveniaEngine.Image(discreteImage).GetDataInformation(receiver);
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// Transforms the values of data ("v;v;...") and sends the results to the receiver.
        /// </summary>
        public static BLerror BDiscreteImage_TransformPoints(int discreteImage, QUAVENIA.PrivateAttributesReceiver receiver, string data,
            NatBDiscreteImage.BLtransformationDirection direction, string crs)
        {
            string[] items = data.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            double[] values = new double[items.Length];
            for (int i = 0; i < items.Length; i++)
                values[i] = double.Parse(items[i], CultureInfo.InvariantCulture);
            BLerror err = QuaveniaEngine.Image(discreteImage).TransformPoints(values, direction, crs);
            if (err == BLerror.BL_SUCCESS || err == BLerror.BL_ERROR_NOT_ACCURATE)
                receiver.SetAttribute("points", values);
            return err;
        }

        public static BLerror BDiscreteImage_CalculateArea(int discreteImage, SWIGTYPE_p_double area, int count, SWIGTYPE_p_double points)
        {
            double value;
            BLerror err = QuaveniaEngine.Image(discreteImage).CalculateArea(out value, points.Read(count));
            area.Write(value);
            return err;
        }

        public static BLerror BDiscreteImage_CalculateLength(int discreteImage, SWIGTYPE_p_double length, int count, SWIGTYPE_p_double points)
        {
            double value;
            BLerror err = QuaveniaEngine.Image(discreteImage).CalculateLength(out value, points.Read(count));
            length.Write(value);
            return err;
        }

        public static BLerror BDiscreteImage_CalculateHeight(int discreteImage, SWIGTYPE_p_double height, double x1, double y1, double x2, double y2)
        {
            double value;
            BLerror err = QuaveniaEngine.Image(discreteImage).CalculateHeight(out value, x1, y1, x2, y2);
            height.Write(value);
            return err;
        }

        public static BLerror BDiscreteImage_CalculateBearing(int discreteImage, SWIGTYPE_p_double bearing, double x1, double y1, double x2, double y2)
        {
            double value;
            BLerror err = QuaveniaEngine.Image(discreteImage).CalculateBearing(out value, x1, y1, x2, y2);
            bearing.Write(value);
            return err;
        }

        public static BLerror BDiscreteImage_CalculateElevation(int discreteImage, SWIGTYPE_p_double height, double x, double y)
        {
            double value;
            BLerror err = QuaveniaEngine.Image(discreteImage).CalculateElevation(out value, x, y);
            height.Write(value);
            return err;
        }

        public static BLerror BDiscreteImage_CalculateHeightMeasuringAngle(int discreteImage, SWIGTYPE_p_double angle, double x, double y)
        {
            double value;
            BLerror err = QuaveniaEngine.Image(discreteImage).CalculateHeightMeasuringAngle(out value, x, y);
            angle.Write(value);
            return err;
        }

        /// <summary>
        /// Writes the length, the number of pixel pairs and the pairs (at most 11).
        /// </summary>
        public static BLerror BDiscreteImage_CalculateGroundLength(int discreteImage, SWIGTYPE_p_double lengthInMeters, SWIGTYPE_p_int arrayLen,
            SWIGTYPE_p_double pointsArray, double inix, double iniy, double dstx, double dsty)
        {
            double value;
            double[] polyline;
            BLerror err = QuaveniaEngine.Image(discreteImage).CalculateGroundLength(out value, out polyline, inix, iniy, dstx, dsty);
            lengthInMeters.Write(value);
            arrayLen.Write(polyline.Length / 2);
            pointsArray.Write(polyline);
            return err;
        }

        /// <summary>
        /// A metadata value of the image; a value the engine's camera model does not hold reads as
        /// zero, false or empty.
        /// </summary>
        private static T Get<T>(int discreteImage, string name)
        {
            object value;
            if (QuaveniaEngine.Image(discreteImage).Metadata.TryGetValue(name, out value))
                return (T)value;
            return typeof(T) == typeof(string) ? (T)(object)string.Empty : default(T);
        }

        public static string BDiscreteImage_GetId(int discreteImage) { return Get<string>(discreteImage, "ID"); }
        public static string BDiscreteImage_GetLibCode(int discreteImage) { return Get<string>(discreteImage, "LibCode"); }
        public static string BDiscreteImage_GetLibCodeExtension(int discreteImage) { return Get<string>(discreteImage, "LibCodeExtension"); }
        public static double BDiscreteImage_GetCenterLat(int discreteImage) { return Get<double>(discreteImage, "CenterLat"); }
        public static double BDiscreteImage_GetCenterLon(int discreteImage) { return Get<double>(discreteImage, "CenterLon"); }
        public static string BDiscreteImage_GetQTreeKey(int discreteImage) { return Get<string>(discreteImage, "QTreeKey"); }
        public static double BDiscreteImage_GetGSD(int discreteImage) { return Get<double>(discreteImage, "GSD"); }
        public static BLorientation BDiscreteImage_GetOrientation(int discreteImage) { return Get<BLorientation>(discreteImage, "Orientation"); }
        public static string BDiscreteImage_GetDate(int discreteImage) { return Get<string>(discreteImage, "Date"); }
        public static int BDiscreteImage_GetImageRows(int discreteImage) { return Get<int>(discreteImage, "ImageRows"); }
        public static int BDiscreteImage_GetImageCols(int discreteImage) { return Get<int>(discreteImage, "ImageCols"); }
        public static double BDiscreteImage_GetULx(int discreteImage) { return Get<double>(discreteImage, "ULx"); }
        public static double BDiscreteImage_GetULy(int discreteImage) { return Get<double>(discreteImage, "ULy"); }
        public static double BDiscreteImage_GetURx(int discreteImage) { return Get<double>(discreteImage, "URx"); }
        public static double BDiscreteImage_GetURy(int discreteImage) { return Get<double>(discreteImage, "URy"); }
        public static double BDiscreteImage_GetLLx(int discreteImage) { return Get<double>(discreteImage, "LLx"); }
        public static double BDiscreteImage_GetLLy(int discreteImage) { return Get<double>(discreteImage, "LLy"); }
        public static double BDiscreteImage_GetLRx(int discreteImage) { return Get<double>(discreteImage, "LRx"); }
        public static double BDiscreteImage_GetLRy(int discreteImage) { return Get<double>(discreteImage, "LRy"); }
        public static double BDiscreteImage_GetCameraLat(int discreteImage) { return Get<double>(discreteImage, "CameraLat"); }
        public static double BDiscreteImage_GetCameraLon(int discreteImage) { return Get<double>(discreteImage, "CameraLon"); }
        public static double BDiscreteImage_GetBearing(int discreteImage) { return Get<double>(discreteImage, "Bearing"); }
        public static double BDiscreteImage_GetRoll(int discreteImage) { return Get<double>(discreteImage, "Roll"); }
        public static double BDiscreteImage_GetDeclin(int discreteImage) { return Get<double>(discreteImage, "Declin"); }
        public static double BDiscreteImage_GetAlt(int discreteImage) { return Get<double>(discreteImage, "Alt"); }
        public static double BDiscreteImage_GetElevation(int discreteImage) { return Get<double>(discreteImage, "Elevation"); }
        public static double BDiscreteImage_GetFPx(int discreteImage) { return Get<double>(discreteImage, "FPx"); }
        public static double BDiscreteImage_GetFPy(int discreteImage) { return Get<double>(discreteImage, "FPy"); }
        public static double BDiscreteImage_GetFocalLen(int discreteImage) { return Get<double>(discreteImage, "FocalLen"); }
        public static double BDiscreteImage_GetK1(int discreteImage) { return Get<double>(discreteImage, "K1"); }
        public static double BDiscreteImage_GetK2(int discreteImage) { return Get<double>(discreteImage, "K2"); }
        public static double BDiscreteImage_GetK3(int discreteImage) { return Get<double>(discreteImage, "K3"); }
        public static double BDiscreteImage_GetPPx(int discreteImage) { return Get<double>(discreteImage, "PPx"); }
        public static double BDiscreteImage_GetPPy(int discreteImage) { return Get<double>(discreteImage, "PPy"); }
        public static double BDiscreteImage_GetOmega(int discreteImage) { return Get<double>(discreteImage, "Omega"); }
        public static double BDiscreteImage_GetPhi(int discreteImage) { return Get<double>(discreteImage, "Phi"); }
        public static double BDiscreteImage_GetKappa(int discreteImage) { return Get<double>(discreteImage, "Kappa"); }
        public static double BDiscreteImage_GetExt0(int discreteImage) { return Get<double>(discreteImage, "Ext0"); }
        public static double BDiscreteImage_GetExt1(int discreteImage) { return Get<double>(discreteImage, "Ext1"); }
        public static double BDiscreteImage_GetExt2(int discreteImage) { return Get<double>(discreteImage, "Ext2"); }
        public static double BDiscreteImage_GetExt3(int discreteImage) { return Get<double>(discreteImage, "Ext3"); }
        public static double BDiscreteImage_GetExt4(int discreteImage) { return Get<double>(discreteImage, "Ext4"); }
        public static double BDiscreteImage_GetExt5(int discreteImage) { return Get<double>(discreteImage, "Ext5"); }
        public static double BDiscreteImage_GetExt6(int discreteImage) { return Get<double>(discreteImage, "Ext6"); }
        public static double BDiscreteImage_GetExt7(int discreteImage) { return Get<double>(discreteImage, "Ext7"); }
        public static double BDiscreteImage_GetExt8(int discreteImage) { return Get<double>(discreteImage, "Ext8"); }
        public static int BDiscreteImage_GetPFLID(int discreteImage) { return Get<int>(discreteImage, "PFLID"); }
        public static int BDiscreteImage_GetPFLHCOV(int discreteImage) { return Get<int>(discreteImage, "PFLHCOV"); }
        public static int BDiscreteImage_GetPFLVCOV(int discreteImage) { return Get<int>(discreteImage, "PFLVCOV"); }
        public static int BDiscreteImage_GetPFLINTVL(int discreteImage) { return Get<int>(discreteImage, "PFLINTVL"); }
        public static double BDiscreteImage_GetRMSx(int discreteImage) { return Get<double>(discreteImage, "RMSx"); }
        public static double BDiscreteImage_GetRMSy(int discreteImage) { return Get<double>(discreteImage, "RMSy"); }
        public static double BDiscreteImage_GetRMSz(int discreteImage) { return Get<double>(discreteImage, "RMSz"); }
        public static double BDiscreteImage_GetRMSo(int discreteImage) { return Get<double>(discreteImage, "RMSo"); }
        public static double BDiscreteImage_GetRMSp(int discreteImage) { return Get<double>(discreteImage, "RMSp"); }
        public static double BDiscreteImage_GetRMSk(int discreteImage) { return Get<double>(discreteImage, "RMSk"); }
        public static double BDiscreteImage_GetSelectedPixelX(int discreteImage) { return Get<double>(discreteImage, "SelectedPixelX"); }
        public static double BDiscreteImage_GetSelectedPixelY(int discreteImage) { return Get<double>(discreteImage, "SelectedPixelY"); }
        public static int BDiscreteImage_GetFLAGS(int discreteImage) { return Get<int>(discreteImage, "FLAGS"); }
        public static string BDiscreteImage_GetImageNameOrg(int discreteImage) { return Get<string>(discreteImage, "ImageNameOrg"); }
        public static int BDiscreteImage_GetUtmZone(int discreteImage) { return Get<int>(discreteImage, "UtmZone"); }
        public static bool BDiscreteImage_GetUtmNorth(int discreteImage) { return Get<bool>(discreteImage, "UtmNorth"); }
        public static int BDiscreteImage_GetFlightLine(int discreteImage) { return Get<int>(discreteImage, "FlightLine"); }
        public static int BDiscreteImage_GetShootId(int discreteImage) { return Get<int>(discreteImage, "ShootId"); }
        public static char BDiscreteImage_GetCamera(int discreteImage) { return Get<char>(discreteImage, "Camera"); }

        #endregion
    }
}
