// Stand-in for GDAL's C# bindings (gdal_csharp, ogr_csharp, osr_csharp): the calls into GDAL's C
// API (libgdal.so.32 through the dllmap in OSGeo.dll.config) and the marshalling that the
// OSGeo.GDAL, OSGeo.OGR and OSGeo.OSR classes share.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace OSGeo
{
    /// <summary>
    /// GDAL's C functions, string and list marshalling, and the error check that turns a GDAL
    /// error into an ApplicationException, as the SWIG bindings do.
    /// </summary>
    internal static class Native
    {
        private const string L = "gdal";

        /// <summary>CE_Failure: errors of this level or above raise an exception.</summary>
        private const int CE_Failure = 3;

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate void ErrorHandler(int eErrClass, int errNo, IntPtr msg);

        /// <summary>Kept in a field so the collector never frees the handler GDAL holds.</summary>
        private static readonly ErrorHandler quietHandler = (c, n, m) => { };

        static Native()
        {
            // GDAL 3 follows the EPSG axis order (4326 is latitude, longitude); the 1.x bindings
            // the code was written for, and every caller, use longitude, latitude.
            CPLSetConfigOption(U("OSR_DEFAULT_AXIS_MAPPING_STRATEGY"), U("TRADITIONAL_GIS_ORDER"));
            // Errors reach the caller as exceptions, not as lines on stderr.
            CPLSetErrorHandler(quietHandler);
        }

        #region Marshalling

        /// <summary>A null-terminated UTF-8 copy of s, or null for null.</summary>
        internal static byte[] U(string s)
        {
            if (s == null)
                return null;
            byte[] b = Encoding.UTF8.GetBytes(s);
            Array.Resize(ref b, b.Length + 1);
            return b;
        }

        /// <summary>Reads a C string as UTF-8; null for a null pointer.</summary>
        internal static string S(IntPtr p)
        {
            if (p == IntPtr.Zero)
                return null;
            int n = 0;
            while (Marshal.ReadByte(p, n) != 0)
                n++;
            byte[] b = new byte[n];
            Marshal.Copy(p, b, 0, n);
            return Encoding.UTF8.GetString(b);
        }

        /// <summary>Reads and frees a string that GDAL allocated for the caller.</summary>
        internal static string Take(IntPtr p)
        {
            string s = S(p);
            if (p != IntPtr.Zero)
                VSIFree(p);
            return s;
        }

        /// <summary>Copies s into unmanaged memory as UTF-8; free it with Marshal.FreeHGlobal.</summary>
        internal static IntPtr Alloc(string s)
        {
            byte[] b = U(s);
            IntPtr p = Marshal.AllocHGlobal(b.Length);
            Marshal.Copy(b, 0, p, b.Length);
            return p;
        }

        /// <summary>
        /// A NULL-terminated char* list (GDAL's option lists); a null array gives a NULL list.
        /// </summary>
        internal sealed class StringList : IDisposable
        {
            private readonly List<IntPtr> strings = new List<IntPtr>();
            private IntPtr list;

            internal StringList(string[] items)
            {
                if (items == null)
                    return;
                list = Marshal.AllocHGlobal(IntPtr.Size * (items.Length + 1));
                for (int i = 0; i < items.Length; i++)
                {
                    IntPtr p = items[i] == null ? IntPtr.Zero : Alloc(items[i]);
                    strings.Add(p);
                    Marshal.WriteIntPtr(list, i * IntPtr.Size, p);
                }
                Marshal.WriteIntPtr(list, items.Length * IntPtr.Size, IntPtr.Zero);
            }

            internal IntPtr Handle
            {
                get { return list; }
            }

            public void Dispose()
            {
                foreach (IntPtr p in strings)
                    if (p != IntPtr.Zero)
                        Marshal.FreeHGlobal(p);
                strings.Clear();
                if (list != IntPtr.Zero)
                    Marshal.FreeHGlobal(list);
                list = IntPtr.Zero;
            }
        }

        #endregion

        #region Errors

        /// <summary>Clears GDAL's last error before a call that Check follows.</summary>
        internal static void Reset()
        {
            CPLErrorReset();
        }

        /// <summary>Throws the last GDAL error of level CE_Failure or above.</summary>
        internal static void Check()
        {
            if (CPLGetLastErrorType() >= CE_Failure)
                throw new ApplicationException(S(CPLGetLastErrorMsg()));
        }

        /// <summary>
        /// Check for calls that return a handle: a NULL result with an error throws. An error
        /// raised on the way to a result (GDAL 3 looking up an authority code the program set,
        /// such as EPSG -1) does not, as the 1.x library raised none.
        /// </summary>
        internal static IntPtr Check(IntPtr handle)
        {
            if (handle == IntPtr.Zero)
                Check();
            return handle;
        }

        /// <summary>Check for calls that return an error code, which is handed back.</summary>
        internal static int Check(int result)
        {
            Check();
            return result;
        }

        #endregion

        #region CPL

        [DllImport(L)] internal static extern void CPLErrorReset();
        [DllImport(L)] internal static extern int CPLGetLastErrorType();
        [DllImport(L)] internal static extern IntPtr CPLGetLastErrorMsg();
        [DllImport(L)] private static extern IntPtr CPLSetErrorHandler(ErrorHandler handler);
        [DllImport(L)] internal static extern void CPLSetConfigOption(byte[] key, byte[] value);
        [DllImport(L)] internal static extern IntPtr CPLGetConfigOption(byte[] key, byte[] defaultValue);
        [DllImport(L)] internal static extern void VSIFree(IntPtr p);

        #endregion

        #region GDAL

        [DllImport(L)] internal static extern void GDALAllRegister();
        [DllImport(L)] internal static extern IntPtr GDALOpen(byte[] file, int access);
        [DllImport(L)] internal static extern IntPtr GDALOpenShared(byte[] file, int access);
        [DllImport(L)] internal static extern void GDALClose(IntPtr ds);
        [DllImport(L)] internal static extern int GDALDereferenceDataset(IntPtr ds);
        [DllImport(L)] internal static extern IntPtr GDALGetDriverByName(byte[] name);
        [DllImport(L)] internal static extern IntPtr GDALGetDatasetDriver(IntPtr ds);
        [DllImport(L)] internal static extern IntPtr GDALGetDriverShortName(IntPtr drv);
        [DllImport(L)] internal static extern IntPtr GDALCreate(IntPtr drv, byte[] file, int x, int y, int bands, int type, IntPtr options);
        [DllImport(L)] internal static extern IntPtr GDALCreateCopy(IntPtr drv, byte[] file, IntPtr src, int strict, IntPtr options, OSGeo.GDAL.Gdal.GDALProgressFuncDelegate progress, IntPtr data);
        [DllImport(L)] internal static extern int GDALGetRasterXSize(IntPtr ds);
        [DllImport(L)] internal static extern int GDALGetRasterYSize(IntPtr ds);
        [DllImport(L)] internal static extern int GDALGetRasterCount(IntPtr ds);
        [DllImport(L)] internal static extern IntPtr GDALGetRasterBand(IntPtr ds, int band);
        [DllImport(L)] internal static extern int GDALGetGeoTransform(IntPtr ds, [Out] double[] transform);
        [DllImport(L)] internal static extern IntPtr GDALGetProjectionRef(IntPtr ds);
        [DllImport(L)] internal static extern IntPtr GDALGetDescription(IntPtr obj);
        [DllImport(L)] internal static extern void GDALFlushCache(IntPtr ds);
        [DllImport(L)] internal static extern int GDALAddBand(IntPtr ds, int type, IntPtr options);
        [DllImport(L)] internal static extern int GDALBuildOverviews(IntPtr ds, byte[] resampling, int n, int[] overviews, int nBands, int[] bands, OSGeo.GDAL.Gdal.GDALProgressFuncDelegate progress, IntPtr data);
        [DllImport(L)] internal static extern int GDALSetGCPs(IntPtr ds, int n, [In] GcpStruct[] gcps, byte[] projection);
        [DllImport(L)] internal static extern int GDALDatasetRasterIO(IntPtr ds, int rw, int xOff, int yOff, int xSize, int ySize, IntPtr buffer, int bufX, int bufY, int type, int bandCount, int[] bandMap, int pixelSpace, int lineSpace, int bandSpace);
        [DllImport(L)] internal static extern IntPtr GDALAutoCreateWarpedVRT(IntPtr ds, byte[] srcWkt, byte[] dstWkt, int resample, double maxError, IntPtr options);
        [DllImport(L)] internal static extern int GDALGetDataTypeSize(int type);
        [DllImport(L)] internal static extern int GDALGetRasterDataType(IntPtr band);
        [DllImport(L)] internal static extern int GDALFillRaster(IntPtr band, double real, double imaginary);
        [DllImport(L)] internal static extern int GDALFlushRasterCache(IntPtr band);
        [DllImport(L)] internal static extern int GDALGetRasterColorInterpretation(IntPtr band);
        [DllImport(L)] internal static extern int GDALSetRasterColorInterpretation(IntPtr band, int interp);
        [DllImport(L)] internal static extern int GDALGetOverviewCount(IntPtr band);
        [DllImport(L)] internal static extern IntPtr GDALGetOverview(IntPtr band, int i);
        [DllImport(L)] internal static extern IntPtr GDALGetRasterColorTable(IntPtr band);
        [DllImport(L)] internal static extern int GDALRasterIO(IntPtr band, int rw, int xOff, int yOff, int xSize, int ySize, byte[] buffer, int bufX, int bufY, int type, int pixelSpace, int lineSpace);
        [DllImport(L)] internal static extern int GDALGetRasterBandXSize(IntPtr band);
        [DllImport(L)] internal static extern int GDALGetRasterBandYSize(IntPtr band);
        [DllImport(L)] internal static extern int GDALGetColorEntryCount(IntPtr table);
        [DllImport(L)] internal static extern IntPtr GDALGetColorEntry(IntPtr table, int i);

        /// <summary>GDAL_GCP as gdal.h lays it out.</summary>
        [StructLayout(LayoutKind.Sequential)]
        internal struct GcpStruct
        {
            public IntPtr Id;
            public IntPtr Info;
            public double Pixel;
            public double Line;
            public double X;
            public double Y;
            public double Z;
        }

        #endregion

        #region OGR

        /// <summary>OGREnvelope as ogr_core.h lays it out.</summary>
        [StructLayout(LayoutKind.Sequential)]
        internal struct EnvelopeStruct
        {
            public double MinX;
            public double MaxX;
            public double MinY;
            public double MaxY;
        }

        [DllImport(L)] internal static extern void OGRRegisterAll();
        [DllImport(L)] internal static extern IntPtr OGROpen(byte[] name, int update, IntPtr drivers);
        [DllImport(L)] internal static extern IntPtr OGRGetDriverByName(byte[] name);
        [DllImport(L)] internal static extern IntPtr OGR_Dr_Open(IntPtr drv, byte[] name, int update);
        [DllImport(L)] internal static extern IntPtr OGR_Dr_CreateDataSource(IntPtr drv, byte[] name, IntPtr options);
        [DllImport(L)] internal static extern int OGR_Dr_DeleteDataSource(IntPtr drv, byte[] name);
        [DllImport(L)] internal static extern void OGR_DS_Destroy(IntPtr ds);
        [DllImport(L)] internal static extern IntPtr OGR_DS_GetDriver(IntPtr ds);
        [DllImport(L)] internal static extern int OGR_DS_GetLayerCount(IntPtr ds);
        [DllImport(L)] internal static extern IntPtr OGR_DS_GetLayer(IntPtr ds, int i);
        [DllImport(L)] internal static extern IntPtr OGR_DS_CreateLayer(IntPtr ds, byte[] name, IntPtr srs, int type, IntPtr options);
        [DllImport(L)] internal static extern IntPtr OGR_DS_CopyLayer(IntPtr ds, IntPtr layer, byte[] name, IntPtr options);
        [DllImport(L)] internal static extern int OGR_DS_DeleteLayer(IntPtr ds, int i);
        [DllImport(L)] internal static extern void OGR_L_ResetReading(IntPtr layer);
        [DllImport(L)] internal static extern IntPtr OGR_L_GetNextFeature(IntPtr layer);
        [DllImport(L)] internal static extern IntPtr OGR_L_GetFeature(IntPtr layer, long fid);
        [DllImport(L)] internal static extern long OGR_L_GetFeatureCount(IntPtr layer, int force);
        [DllImport(L)] internal static extern IntPtr OGR_L_GetLayerDefn(IntPtr layer);
        [DllImport(L)] internal static extern IntPtr OGR_L_GetName(IntPtr layer);
        [DllImport(L)] internal static extern int OGR_L_GetGeomType(IntPtr layer);
        [DllImport(L)] internal static extern int OGR_L_GetExtent(IntPtr layer, out EnvelopeStruct envelope, int force);
        [DllImport(L)] internal static extern IntPtr OGR_L_GetSpatialRef(IntPtr layer);
        [DllImport(L)] internal static extern void OGR_L_SetSpatialFilter(IntPtr layer, IntPtr geometry);
        [DllImport(L)] internal static extern void OGR_L_SetSpatialFilterRect(IntPtr layer, double minX, double minY, double maxX, double maxY);
        [DllImport(L)] internal static extern int OGR_L_CreateFeature(IntPtr layer, IntPtr feature);
        [DllImport(L)] internal static extern int OGR_L_CreateField(IntPtr layer, IntPtr field, int approxOK);
        [DllImport(L)] internal static extern IntPtr OGR_F_Create(IntPtr defn);
        [DllImport(L)] internal static extern void OGR_F_Destroy(IntPtr feature);
        [DllImport(L)] internal static extern long OGR_F_GetFID(IntPtr feature);
        [DllImport(L)] internal static extern int OGR_F_SetFID(IntPtr feature, long fid);
        [DllImport(L)] internal static extern int OGR_F_GetFieldCount(IntPtr feature);
        [DllImport(L)] internal static extern double OGR_F_GetFieldAsDouble(IntPtr feature, int i);
        [DllImport(L)] internal static extern int OGR_F_GetFieldAsInteger(IntPtr feature, int i);
        [DllImport(L)] internal static extern IntPtr OGR_F_GetFieldAsString(IntPtr feature, int i);
        [DllImport(L)] internal static extern int OGR_F_GetFieldIndex(IntPtr feature, byte[] name);
        [DllImport(L)] internal static extern void OGR_F_SetFieldDouble(IntPtr feature, int i, double value);
        [DllImport(L)] internal static extern void OGR_F_SetFieldInteger(IntPtr feature, int i, int value);
        [DllImport(L)] internal static extern void OGR_F_SetFieldString(IntPtr feature, int i, byte[] value);
        [DllImport(L)] internal static extern IntPtr OGR_F_GetGeometryRef(IntPtr feature);
        [DllImport(L)] internal static extern int OGR_F_SetGeometry(IntPtr feature, IntPtr geometry);
        [DllImport(L)] internal static extern int OGR_FD_GetFieldCount(IntPtr defn);
        [DllImport(L)] internal static extern IntPtr OGR_FD_GetFieldDefn(IntPtr defn, int i);
        [DllImport(L)] internal static extern int OGR_FD_GetFieldIndex(IntPtr defn, byte[] name);
        [DllImport(L)] internal static extern IntPtr OGR_FD_GetName(IntPtr defn);
        [DllImport(L)] internal static extern IntPtr OGR_Fld_Create(byte[] name, int type);
        [DllImport(L)] internal static extern void OGR_Fld_Destroy(IntPtr field);
        [DllImport(L)] internal static extern int OGR_Fld_GetType(IntPtr field);
        [DllImport(L)] internal static extern IntPtr OGR_Fld_GetNameRef(IntPtr field);
        [DllImport(L)] internal static extern int OGR_G_CreateFromWkt(ref IntPtr text, IntPtr srs, out IntPtr geometry);
        [DllImport(L)] internal static extern void OGR_G_DestroyGeometry(IntPtr geometry);
        [DllImport(L)] internal static extern IntPtr OGR_G_Clone(IntPtr geometry);
        [DllImport(L)] internal static extern void OGR_G_AssignSpatialReference(IntPtr geometry, IntPtr srs);
        [DllImport(L)] internal static extern void OGR_G_GetEnvelope(IntPtr geometry, out EnvelopeStruct envelope);
        [DllImport(L)] internal static extern int OGR_G_GetGeometryCount(IntPtr geometry);
        [DllImport(L)] internal static extern IntPtr OGR_G_GetGeometryRef(IntPtr geometry, int i);
        [DllImport(L)] internal static extern int OGR_G_GetGeometryType(IntPtr geometry);
        [DllImport(L)] internal static extern int OGR_G_GetPointCount(IntPtr geometry);
        [DllImport(L)] internal static extern double OGR_G_GetX(IntPtr geometry, int i);
        [DllImport(L)] internal static extern double OGR_G_GetY(IntPtr geometry, int i);
        [DllImport(L)] internal static extern int OGR_G_Transform(IntPtr geometry, IntPtr transformation);
        [DllImport(L)] internal static extern int OGR_G_TransformTo(IntPtr geometry, IntPtr srs);

        #endregion

        #region OSR

        [DllImport(L)] internal static extern IntPtr OSRNewSpatialReference(byte[] wkt);
        [DllImport(L)] internal static extern void OSRRelease(IntPtr srs);
        [DllImport(L)] internal static extern int OSRReference(IntPtr srs);
        [DllImport(L)] internal static extern int OSRImportFromEPSG(IntPtr srs, int code);
        [DllImport(L)] internal static extern int OSRImportFromProj4(IntPtr srs, byte[] proj4);
        [DllImport(L)] internal static extern int OSRImportFromWkt(IntPtr srs, ref IntPtr wkt);
        [DllImport(L)] internal static extern int OSRExportToWkt(IntPtr srs, out IntPtr wkt);
        [DllImport(L)] internal static extern int OSRExportToPrettyWkt(IntPtr srs, out IntPtr wkt, int simplify);
        [DllImport(L)] internal static extern int OSRExportToProj4(IntPtr srs, out IntPtr proj4);
        [DllImport(L)] internal static extern IntPtr OSRGetAttrValue(IntPtr srs, byte[] key, int child);
        [DllImport(L)] internal static extern IntPtr OSRGetAuthorityCode(IntPtr srs, byte[] key);
        [DllImport(L)] internal static extern int OSRIsSame(IntPtr srs, IntPtr other);
        [DllImport(L)] internal static extern int OSRSetAuthority(IntPtr srs, byte[] key, byte[] authority, int code);
        [DllImport(L)] internal static extern int OSRValidate(IntPtr srs);
        [DllImport(L)] internal static extern int OSRMorphToESRI(IntPtr srs);
        [DllImport(L)] internal static extern IntPtr OCTNewCoordinateTransformation(IntPtr src, IntPtr dst);
        [DllImport(L)] internal static extern void OCTDestroyCoordinateTransformation(IntPtr ct);
        [DllImport(L)] internal static extern int OCTTransform(IntPtr ct, int count, [In, Out] double[] x, [In, Out] double[] y, [In, Out] double[] z);

        #endregion
    }
}
