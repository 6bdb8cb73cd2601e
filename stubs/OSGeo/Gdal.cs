// Stand-in for GDAL's C# raster bindings (namespace OSGeo.GDAL, gdal_csharp): the members that the
// program calls, in the GDAL 1.x signatures it uses, each calling GDAL's C API (Native.cs).
using System;
using System.Runtime.InteropServices;

namespace OSGeo.GDAL
{
    /// <summary>GDALAccess.</summary>
    public enum Access
    {
        GA_ReadOnly = 0,
        GA_Update = 1
    }

    /// <summary>GDALDataType (the values the program uses).</summary>
    public enum DataType
    {
        /// <summary>
        /// Only these four types have names here, unlike GDAL's DataType, which names every GDAL
        /// type; a band of another type, such as Float32, still casts to its number in
        /// Band.DataType.
        /// </summary>
        GDT_Unknown = 0,
        GDT_Byte = 1,
        GDT_UInt16 = 2,
        GDT_Int16 = 3
    }

    /// <summary>GDALColorInterp (the values the program uses).</summary>
    public enum ColorInterp
    {
        /// <summary>
        /// GDAL's ColorInterp has further named values beyond these seven; a band reporting one of
        /// them yields an unnamed number here.
        /// </summary>
        GCI_Undefined = 0,
        GCI_GrayIndex = 1,
        GCI_PaletteIndex = 2,
        GCI_RedBand = 3,
        GCI_GreenBand = 4,
        GCI_BlueBand = 5,
        GCI_AlphaBand = 6
    }

    /// <summary>GDALResampleAlg (the values the program uses).</summary>
    public enum ResampleAlg
    {
        GRA_NearestNeighbour = 0,
        GRA_Bilinear = 1
    }

    /// <summary>Module-level GDAL functions.</summary>
    public static class Gdal
    {
        /// <summary>GDALProgressFunc: return 1 to go on, 0 to cancel.</summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate int GDALProgressFuncDelegate(double Complete, IntPtr Message, IntPtr Data);

        public static void AllRegister()
        {
            Native.Reset();
            Native.GDALAllRegister();
        }

        public static void SetConfigOption(string key, string value)
        {
            Native.Reset();
            Native.CPLSetConfigOption(Native.U(key), Native.U(value));
        }

        /// <summary>
        /// The default is applied here: GDAL would hand back a pointer to a marshalled copy of it
        /// that is freed when the call returns.
        /// </summary>
        public static string GetConfigOption(string key, string defaultValue)
        {
            Native.Reset();
            string value = Native.S(Native.CPLGetConfigOption(Native.U(key), null));
            return value ?? defaultValue;
        }

        /// <summary>Size of one value of the type, in bits.</summary>
        public static int GetDataTypeSize(DataType type)
        {
            Native.Reset();
            return Native.GDALGetDataTypeSize((int)type);
        }

        /// <summary>The driver, or null when GDAL has none of that name.</summary>
        public static Driver GetDriverByName(string name)
        {
            Native.Reset();
            IntPtr h = Native.Check(Native.GDALGetDriverByName(Native.U(name)));
            return h == IntPtr.Zero ? null : new Driver(h);
        }

        public static Dataset Open(string utf8_path, Access eAccess)
        {
            Native.Reset();
            return Dataset.Own(Native.Check(Native.GDALOpen(Native.U(utf8_path), (int)eAccess)));
        }

        public static Dataset OpenShared(string utf8_path, Access eAccess)
        {
            Native.Reset();
            return Dataset.Own(Native.Check(Native.GDALOpenShared(Native.U(utf8_path), (int)eAccess)));
        }

        /// <summary>A virtual dataset that warps src_ds from one WKT system to another.</summary>
        public static Dataset AutoCreateWarpedVRT(Dataset src_ds, string src_wkt, string dst_wkt, ResampleAlg eResampleAlg, double maxerror)
        {
            Native.Reset();
            IntPtr h = Native.GDALAutoCreateWarpedVRT(src_ds.Handle, Native.U(src_wkt), Native.U(dst_wkt), (int)eResampleAlg, maxerror, IntPtr.Zero);
            Native.Check();
            if (h == IntPtr.Zero)
                throw new ApplicationException("AutoCreateWarpedVRT failed");
            return Dataset.Own(h);
        }

        /// <summary>
        /// Runs a GDAL call that takes a progress callback and its data string, keeping both alive
        /// until it returns.
        /// </summary>
        internal static T WithProgress<T>(GDALProgressFuncDelegate callback, string callback_data, Func<IntPtr, T> call)
        {
            IntPtr data = callback_data == null ? IntPtr.Zero : Native.Alloc(callback_data);
            try
            {
                return call(data);
            }
            finally
            {
                GC.KeepAlive(callback);
                if (data != IntPtr.Zero)
                    Marshal.FreeHGlobal(data);
            }
        }
    }

    /// <summary>A GDAL driver; drivers belong to GDAL, so Dispose does nothing.</summary>
    public class Driver : IDisposable
    {
        private readonly IntPtr handle;

        internal Driver(IntPtr handle)
        {
            this.handle = handle;
        }

        public string ShortName
        {
            get { return Native.S(Native.GDALGetDriverShortName(handle)); }
        }

        public Dataset Create(string utf8_path, int xsize, int ysize, int bands, DataType eType, string[] options)
        {
            using (var list = new Native.StringList(options))
            {
                Native.Reset();
                return Dataset.Own(Native.Check(Native.GDALCreate(handle, Native.U(utf8_path), xsize, ysize, bands, (int)eType, list.Handle)));
            }
        }

        public Dataset CreateCopy(string utf8_path, Dataset src, int strict, string[] options, Gdal.GDALProgressFuncDelegate callback, string callback_data)
        {
            using (var list = new Native.StringList(options))
            {
                return Gdal.WithProgress(callback, callback_data, data =>
                {
                    Native.Reset();
                    return Dataset.Own(Native.Check(Native.GDALCreateCopy(handle, Native.U(utf8_path), src.Handle, strict, list.Handle, callback, data)));
                });
            }
        }

        public void Dispose()
        {
        }
    }

    /// <summary>A raster dataset, closed by Dispose (or by the collector).</summary>
    public class Dataset : IDisposable
    {
        private IntPtr handle;

        private Dataset(IntPtr handle)
        {
            this.handle = handle;
        }

        ~Dataset()
        {
            Dispose();
        }

        /// <summary>Wraps a dataset the caller owns; null for a NULL handle.</summary>
        internal static Dataset Own(IntPtr handle)
        {
            return handle == IntPtr.Zero ? null : new Dataset(handle);
        }

        internal IntPtr Handle
        {
            get
            {
                if (handle == IntPtr.Zero)
                    throw new ObjectDisposedException("Dataset");
                return handle;
            }
        }

        public int RasterXSize
        {
            get { return Native.GDALGetRasterXSize(Handle); }
        }

        public int RasterYSize
        {
            get { return Native.GDALGetRasterYSize(Handle); }
        }

        public int RasterCount
        {
            get { return Native.GDALGetRasterCount(Handle); }
        }

        public Driver GetDriver()
        {
            IntPtr h = Native.GDALGetDatasetDriver(Handle);
            return h == IntPtr.Zero ? null : new Driver(h);
        }

        public string GetDescription()
        {
            return Native.S(Native.GDALGetDescription(Handle));
        }

        public string GetProjectionRef()
        {
            return Native.S(Native.GDALGetProjectionRef(Handle));
        }

        public void GetGeoTransform(double[] argout)
        {
            Native.Reset();
            Native.GDALGetGeoTransform(Handle, argout);
        }

        /// <summary>Band 1..RasterCount; it keeps this dataset alive.</summary>
        public Band GetRasterBand(int nBand)
        {
            Native.Reset();
            IntPtr h = Native.Check(Native.GDALGetRasterBand(Handle, nBand));
            return h == IntPtr.Zero ? null : new Band(h, this);
        }

        public void FlushCache()
        {
            Native.Reset();
            Native.GDALFlushCache(Handle);
            Native.Check();
        }

        public int AddBand(DataType datatype, string[] options)
        {
            using (var list = new Native.StringList(options))
            {
                Native.Reset();
                return Native.Check(Native.GDALAddBand(Handle, (int)datatype, list.Handle));
            }
        }

        public int BuildOverviews(string resampling, int[] overviewlist, Gdal.GDALProgressFuncDelegate callback, string callback_data)
        {
            return Gdal.WithProgress(callback, callback_data, data =>
            {
                Native.Reset();
                return Native.Check(Native.GDALBuildOverviews(Handle, Native.U(resampling), overviewlist.Length, overviewlist, 0, null, callback, data));
            });
        }

        public int SetGCPs(GCP[] pGCPs, string pszGCPProjection)
        {
            var gcps = new Native.GcpStruct[pGCPs.Length];
            try
            {
                for (int i = 0; i < pGCPs.Length; i++)
                {
                    gcps[i].Id = Native.Alloc(pGCPs[i].Id ?? "");
                    gcps[i].Info = Native.Alloc(pGCPs[i].Info ?? "");
                    gcps[i].Pixel = pGCPs[i].GCPPixel;
                    gcps[i].Line = pGCPs[i].GCPLine;
                    gcps[i].X = pGCPs[i].GCPX;
                    gcps[i].Y = pGCPs[i].GCPY;
                    gcps[i].Z = pGCPs[i].GCPZ;
                }
                Native.Reset();
                return Native.Check(Native.GDALSetGCPs(Handle, gcps.Length, gcps, Native.U(pszGCPProjection)));
            }
            finally
            {
                foreach (var g in gcps)
                {
                    if (g.Id != IntPtr.Zero)
                        Marshal.FreeHGlobal(g.Id);
                    if (g.Info != IntPtr.Zero)
                        Marshal.FreeHGlobal(g.Info);
                }
            }
        }

        /// <summary>Reads bands into caller memory (GDALDatasetRasterIO, GF_Read).</summary>
        public int ReadRaster(int xOff, int yOff, int xSize, int ySize, IntPtr buffer, int buf_xSize, int buf_ySize, DataType buf_type, int bandCount, int[] bandMap, int pixelSpace, int lineSpace, int bandSpace)
        {
            Native.Reset();
            return Native.Check(Native.GDALDatasetRasterIO(Handle, 0, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, (int)buf_type, bandCount, bandMap, pixelSpace, lineSpace, bandSpace));
        }

        /// <summary>
        /// Lets go of the dataset; later calls do nothing. It is closed once nothing else holds
        /// it (a warped dataset holds its source), as the bindings do.
        /// </summary>
        public void Dispose()
        {
            if (handle != IntPtr.Zero)
            {
                if (Native.GDALDereferenceDataset(handle) <= 0)
                    Native.GDALClose(handle);
                handle = IntPtr.Zero;
            }
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>A raster band, owned by its dataset, which it keeps alive.</summary>
    public class Band
    {
        private readonly IntPtr handle;
        private readonly Dataset parent;

        internal Band(IntPtr handle, Dataset parent)
        {
            this.handle = handle;
            this.parent = parent;
        }

        public int XSize
        {
            get { return Native.GDALGetRasterBandXSize(handle); }
        }

        public int YSize
        {
            get { return Native.GDALGetRasterBandYSize(handle); }
        }

        public DataType DataType
        {
            get { return (DataType)Native.GDALGetRasterDataType(handle); }
        }

        public ColorInterp GetRasterColorInterpretation()
        {
            return (ColorInterp)Native.GDALGetRasterColorInterpretation(handle);
        }

        public ColorInterp GetColorInterpretation()
        {
            return GetRasterColorInterpretation();
        }

        public int SetColorInterpretation(ColorInterp val)
        {
            Native.Reset();
            return Native.Check(Native.GDALSetRasterColorInterpretation(handle, (int)val));
        }

        /// <summary>The palette, or null; it keeps this band alive.</summary>
        public ColorTable GetRasterColorTable()
        {
            IntPtr h = Native.GDALGetRasterColorTable(handle);
            return h == IntPtr.Zero ? null : new ColorTable(h, this);
        }

        public int GetOverviewCount()
        {
            return Native.GDALGetOverviewCount(handle);
        }

        public Band GetOverview(int i)
        {
            Native.Reset();
            IntPtr h = Native.Check(Native.GDALGetOverview(handle, i));
            return h == IntPtr.Zero ? null : new Band(h, parent);
        }

        public int Fill(double real_fill, double imag_fill)
        {
            Native.Reset();
            return Native.Check(Native.GDALFillRaster(handle, real_fill, imag_fill));
        }

        public int FlushCache()
        {
            Native.Reset();
            return Native.Check(Native.GDALFlushRasterCache(handle));
        }

        /// <summary>Reads bytes (GDALRasterIO, GF_Read, GDT_Byte).</summary>
        public int ReadRaster(int xOff, int yOff, int xSize, int ySize, byte[] buffer, int buf_xSize, int buf_ySize, int pixelSpace, int lineSpace)
        {
            Native.Reset();
            return Native.Check(Native.GDALRasterIO(handle, 0, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, (int)DataType.GDT_Byte, pixelSpace, lineSpace));
        }

        /// <summary>Writes bytes (GDALRasterIO, GF_Write, GDT_Byte).</summary>
        public int WriteRaster(int xOff, int yOff, int xSize, int ySize, byte[] buffer, int buf_xSize, int buf_ySize, int pixelSpace, int lineSpace)
        {
            Native.Reset();
            return Native.Check(Native.GDALRasterIO(handle, 1, xOff, yOff, xSize, ySize, buffer, buf_xSize, buf_ySize, (int)DataType.GDT_Byte, pixelSpace, lineSpace));
        }
    }

    /// <summary>A band's palette, owned by the band, which it keeps alive.</summary>
    public class ColorTable
    {
        private readonly IntPtr handle;
        private readonly Band parent;

        internal ColorTable(IntPtr handle, Band parent)
        {
            this.handle = handle;
            this.parent = parent;
        }

        public int GetCount()
        {
            return Native.GDALGetColorEntryCount(handle);
        }

        /// <summary>A copy of entry i (c1..c4 = red, green, blue, alpha for RGB palettes).</summary>
        public ColorEntry GetColorEntry(int entry)
        {
            IntPtr p = Native.GDALGetColorEntry(handle, entry);
            if (p == IntPtr.Zero)
                return null;
            return new ColorEntry
            {
                c1 = Marshal.ReadInt16(p, 0),
                c2 = Marshal.ReadInt16(p, 2),
                c3 = Marshal.ReadInt16(p, 4),
                c4 = Marshal.ReadInt16(p, 6)
            };
        }
    }

    /// <summary>GDALColorEntry.</summary>
    public class ColorEntry
    {
        public short c1;
        public short c2;
        public short c3;
        public short c4;
    }

    /// <summary>A ground control point: pixel/line position and its georeferenced X, Y, Z.</summary>
    public class GCP
    {
        /// <summary>
        /// These are internal read-only fields set only by the constructor, whereas GDAL's GCP
        /// exposes them as public properties that can be set.
        /// </summary>
        internal readonly double GCPX;
        internal readonly double GCPY;
        internal readonly double GCPZ;
        internal readonly double GCPPixel;
        internal readonly double GCPLine;
        internal readonly string Info;
        internal readonly string Id;

        public GCP(double x, double y, double z, double pixel, double line, string info, string id)
        {
            GCPX = x;
            GCPY = y;
            GCPZ = z;
            GCPPixel = pixel;
            GCPLine = line;
            Info = info;
            Id = id;
        }
    }
}
