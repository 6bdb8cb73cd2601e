// Stand-in for GDAL's C# vector bindings (namespace OSGeo.OGR, ogr_csharp): the members that the
// program calls, in the GDAL 1.x signatures it uses (int feature ids and counts), each calling
// GDAL's C API (Native.cs).
using System;
using System.Runtime.InteropServices;
using OSGeo.OSR;

namespace OSGeo.OGR
{
    /// <summary>OGRwkbGeometryType (the values the program uses).</summary>
    public enum wkbGeometryType
    {
        wkbUnknown = 0,
        wkbPoint = 1,
        wkbLineString = 2,
        wkbPolygon = 3,
        wkbMultiPoint = 4,
        wkbMultiLineString = 5,
        wkbMultiPolygon = 6,
        wkbGeometryCollection = 7,
        wkbNone = 100,
        wkbLinearRing = 101,
        wkbPoint25D = unchecked((int)0x80000001),
        wkbLineString25D = unchecked((int)0x80000002),
        wkbPolygon25D = unchecked((int)0x80000003),
        wkbMultiPoint25D = unchecked((int)0x80000004),
        wkbMultiLineString25D = unchecked((int)0x80000005),
        wkbMultiPolygon25D = unchecked((int)0x80000006)
    }

    /// <summary>OGRFieldType (the values the program uses).</summary>
    public enum FieldType
    {
        OFTInteger = 0,
        OFTReal = 2,
        OFTString = 4,
        OFTDate = 9,
        OFTDateTime = 11
    }

    /// <summary>Module-level OGR functions.</summary>
    public static class Ogr
    {
        public static void RegisterAll()
        {
            Native.Reset();
            Native.OGRRegisterAll();
        }

        /// <summary>The data source, or null when no driver can open it.</summary>
        public static DataSource Open(string utf8_path, int update)
        {
            Native.Reset();
            return DataSource.Own(Native.Check(Native.OGROpen(Native.U(utf8_path), update, IntPtr.Zero)));
        }

        /// <summary>The driver, or null when OGR has none of that name.</summary>
        public static Driver GetDriverByName(string name)
        {
            Native.Reset();
            IntPtr h = Native.Check(Native.OGRGetDriverByName(Native.U(name)));
            return h == IntPtr.Zero ? null : new Driver(h);
        }

        /// <summary>A geometry read from WKT; val is left holding the text after it.</summary>
        public static Geometry CreateGeometryFromWkt(ref string val, SpatialReference reference)
        {
            return Geometry.FromWkt(ref val, reference);
        }
    }

    /// <summary>An OGR driver; drivers belong to OGR, so Dispose does nothing.</summary>
    public class Driver : IDisposable
    {
        private readonly IntPtr handle;

        internal Driver(IntPtr handle)
        {
            this.handle = handle;
        }

        public DataSource Open(string utf8_path, int update)
        {
            Native.Reset();
            return DataSource.Own(Native.Check(Native.OGR_Dr_Open(handle, Native.U(utf8_path), update)));
        }

        public DataSource CreateDataSource(string utf8_path, string[] options)
        {
            using (var list = new Native.StringList(options))
            {
                Native.Reset();
                return DataSource.Own(Native.Check(Native.OGR_Dr_CreateDataSource(handle, Native.U(utf8_path), list.Handle)));
            }
        }

        public int DeleteDataSource(string utf8_path)
        {
            Native.Reset();
            return Native.Check(Native.OGR_Dr_DeleteDataSource(handle, Native.U(utf8_path)));
        }

        public void Dispose()
        {
        }
    }

    /// <summary>An open vector data source, closed by Dispose (or by the collector).</summary>
    public class DataSource : IDisposable
    {
        private IntPtr handle;

        private DataSource(IntPtr handle)
        {
            this.handle = handle;
        }

        ~DataSource()
        {
            Dispose();
        }

        internal static DataSource Own(IntPtr handle)
        {
            return handle == IntPtr.Zero ? null : new DataSource(handle);
        }

        internal IntPtr Handle
        {
            get
            {
                if (handle == IntPtr.Zero)
                    throw new ObjectDisposedException("DataSource");
                return handle;
            }
        }

        public Driver GetDriver()
        {
            IntPtr h = Native.OGR_DS_GetDriver(Handle);
            return h == IntPtr.Zero ? null : new Driver(h);
        }

        public int GetLayerCount()
        {
            return Native.OGR_DS_GetLayerCount(Handle);
        }

        /// <summary>Layer i; it keeps this data source alive.</summary>
        public Layer GetLayerByIndex(int index)
        {
            Native.Reset();
            return Layer.Borrow(Native.Check(Native.OGR_DS_GetLayer(Handle, index)), this);
        }

        public Layer CreateLayer(string name, SpatialReference srs, wkbGeometryType geom_type, string[] options)
        {
            using (var list = new Native.StringList(options))
            {
                Native.Reset();
                IntPtr h = Native.OGR_DS_CreateLayer(Handle, Native.U(name), srs == null ? IntPtr.Zero : srs.Handle, (int)geom_type, list.Handle);
                return Layer.Borrow(Native.Check(h), this);
            }
        }

        public Layer CopyLayer(Layer src_layer, string new_name, string[] options)
        {
            using (var list = new Native.StringList(options))
            {
                Native.Reset();
                return Layer.Borrow(Native.Check(Native.OGR_DS_CopyLayer(Handle, src_layer.Handle, Native.U(new_name), list.Handle)), this);
            }
        }

        public int DeleteLayer(int index)
        {
            Native.Reset();
            return Native.Check(Native.OGR_DS_DeleteLayer(Handle, index));
        }

        /// <summary>Closes the data source (its layers go with it); later calls do nothing.</summary>
        public void Dispose()
        {
            if (handle != IntPtr.Zero)
            {
                Native.OGR_DS_Destroy(handle);
                handle = IntPtr.Zero;
            }
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>A layer, owned by its data source, which it keeps alive; Dispose does nothing.</summary>
    public class Layer : IDisposable
    {
        private readonly IntPtr handle;
        private readonly DataSource parent;

        private Layer(IntPtr handle, DataSource parent)
        {
            this.handle = handle;
            this.parent = parent;
        }

        internal static Layer Borrow(IntPtr handle, DataSource parent)
        {
            return handle == IntPtr.Zero ? null : new Layer(handle, parent);
        }

        internal IntPtr Handle
        {
            get { return handle; }
        }

        public string GetName()
        {
            return Native.S(Native.OGR_L_GetName(handle));
        }

        public wkbGeometryType GetGeomType()
        {
            // The enum names only some of OGR's type codes, so a code GDAL returns outside them
            // (curved or measured types, for instance) comes back here as an unnamed number that
            // matches no member, unlike the full bindings, whose enum names those types.
            return (wkbGeometryType)Native.OGR_L_GetGeomType(handle);
        }

        /// <summary>The layer's schema; it keeps this layer alive.</summary>
        public FeatureDefn GetLayerDefn()
        {
            IntPtr h = Native.OGR_L_GetLayerDefn(handle);
            return h == IntPtr.Zero ? null : new FeatureDefn(h, this);
        }

        public void ResetReading()
        {
            Native.OGR_L_ResetReading(handle);
        }

        /// <summary>The next feature (the caller owns it), or null at the end.</summary>
        public Feature GetNextFeature()
        {
            Native.Reset();
            return Feature.Own(Native.Check(Native.OGR_L_GetNextFeature(handle)));
        }

        /// <summary>The feature with that id (the caller owns it), or null.</summary>
        public Feature GetFeature(int fid)
        {
            Native.Reset();
            return Feature.Own(Native.Check(Native.OGR_L_GetFeature(handle, fid)));
        }

        public int GetFeatureCount(int force)
        {
            Native.Reset();
            return (int)Native.OGR_L_GetFeatureCount(handle, force);
        }

        public int GetExtent(Envelope extent, int force)
        {
            Native.EnvelopeStruct e;
            Native.Reset();
            int err = Native.OGR_L_GetExtent(handle, out e, force);
            extent.Set(e);
            return Native.Check(err);
        }

        /// <summary>The layer's system, or null; it stays valid after the layer is gone.</summary>
        public SpatialReference GetSpatialRef()
        {
            return SpatialReference.Borrow(Native.OGR_L_GetSpatialRef(handle));
        }

        /// <summary>Keeps only features that meet a copy of filter; null clears the filter.</summary>
        public void SetSpatialFilter(Geometry filter)
        {
            Native.Reset();
            Native.OGR_L_SetSpatialFilter(handle, filter == null ? IntPtr.Zero : filter.Handle);
            Native.Check();
        }

        public void SetSpatialFilterRect(double minx, double miny, double maxx, double maxy)
        {
            Native.Reset();
            Native.OGR_L_SetSpatialFilterRect(handle, minx, miny, maxx, maxy);
            Native.Check();
        }

        public int CreateField(FieldDefn field_def, int approx_ok)
        {
            Native.Reset();
            return Native.Check(Native.OGR_L_CreateField(handle, field_def.Handle, approx_ok));
        }

        public int CreateFeature(Feature feature)
        {
            Native.Reset();
            return Native.Check(Native.OGR_L_CreateFeature(handle, feature.Handle));
        }

        public void Dispose()
        {
        }
    }

    /// <summary>A layer's schema, owned by the layer, which it keeps alive.</summary>
    public class FeatureDefn
    {
        private readonly IntPtr handle;
        private readonly object parent;

        internal FeatureDefn(IntPtr handle, object parent)
        {
            this.handle = handle;
            this.parent = parent;
        }

        internal IntPtr Handle
        {
            get { return handle; }
        }

        public string GetName()
        {
            return Native.S(Native.OGR_FD_GetName(handle));
        }

        public int GetFieldCount()
        {
            return Native.OGR_FD_GetFieldCount(handle);
        }

        /// <summary>Field i; it keeps this schema alive.</summary>
        public FieldDefn GetFieldDefn(int i)
        {
            Native.Reset();
            IntPtr h = Native.Check(Native.OGR_FD_GetFieldDefn(handle, i));
            return h == IntPtr.Zero ? null : new FieldDefn(h, this);
        }

        /// <summary>The index of the named field, or -1.</summary>
        public int GetFieldIndex(string name)
        {
            return Native.OGR_FD_GetFieldIndex(handle, Native.U(name));
        }
    }

    /// <summary>A field's definition: owned when made here, else owned by its schema.</summary>
    public class FieldDefn : IDisposable
    {
        private IntPtr handle;
        private readonly object parent;
        private readonly bool owned;

        public FieldDefn(string name, FieldType field_type)
        {
            Native.Reset();
            handle = Native.Check(Native.OGR_Fld_Create(Native.U(name), (int)field_type));
            owned = true;
        }

        internal FieldDefn(IntPtr handle, object parent)
        {
            this.handle = handle;
            this.parent = parent;
        }

        ~FieldDefn()
        {
            Dispose();
        }

        internal IntPtr Handle
        {
            get { return handle; }
        }

        /// <summary>
        /// The field's type; GDAL 2's 64-bit integers are read as integers, the only integer type
        /// of the 1.x bindings.
        /// </summary>
        public FieldType GetFieldType()
        {
            int t = Native.OGR_Fld_GetType(handle);
            const int OFTInteger64 = 12;
            return t == OFTInteger64 ? FieldType.OFTInteger : (FieldType)t;
        }

        public string GetName()
        {
            return GetNameRef();
        }

        public string GetNameRef()
        {
            return Native.S(Native.OGR_Fld_GetNameRef(handle));
        }

        public void Dispose()
        {
            if (owned && handle != IntPtr.Zero)
            {
                Native.OGR_Fld_Destroy(handle);
                handle = IntPtr.Zero;
            }
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>A feature, owned by the caller, destroyed by Dispose (or by the collector).</summary>
    public class Feature : IDisposable
    {
        private IntPtr handle;

        public Feature(FeatureDefn feature_def)
        {
            Native.Reset();
            handle = Native.Check(Native.OGR_F_Create(feature_def.Handle));
        }

        private Feature(IntPtr handle)
        {
            this.handle = handle;
        }

        ~Feature()
        {
            Dispose();
        }

        internal static Feature Own(IntPtr handle)
        {
            return handle == IntPtr.Zero ? null : new Feature(handle);
        }

        internal IntPtr Handle
        {
            get
            {
                if (handle == IntPtr.Zero)
                    throw new ObjectDisposedException("Feature");
                return handle;
            }
        }

        public int GetFID()
        {
            return (int)Native.OGR_F_GetFID(Handle);
        }

        public int SetFID(int fid)
        {
            Native.Reset();
            return Native.Check(Native.OGR_F_SetFID(Handle, fid));
        }

        public int GetFieldCount()
        {
            return Native.OGR_F_GetFieldCount(Handle);
        }

        public string GetFieldAsString(int id)
        {
            Native.Reset();
            string s = Native.S(Native.OGR_F_GetFieldAsString(Handle, id));
            Native.Check();
            return s;
        }

        public double GetFieldAsDouble(int id)
        {
            Native.Reset();
            double d = Native.OGR_F_GetFieldAsDouble(Handle, id);
            Native.Check();
            return d;
        }

        public int GetFieldAsInteger(int id)
        {
            Native.Reset();
            int i = Native.OGR_F_GetFieldAsInteger(Handle, id);
            Native.Check();
            return i;
        }

        public void SetField(string name, string value)
        {
            int i = FieldIndex(name);
            Native.Reset();
            Native.OGR_F_SetFieldString(Handle, i, Native.U(value));
            Native.Check();
        }

        public void SetField(string name, int value)
        {
            int i = FieldIndex(name);
            Native.Reset();
            Native.OGR_F_SetFieldInteger(Handle, i, value);
            Native.Check();
        }

        public void SetField(string name, double value)
        {
            int i = FieldIndex(name);
            Native.Reset();
            Native.OGR_F_SetFieldDouble(Handle, i, value);
            Native.Check();
        }

        private int FieldIndex(string name)
        {
            int i = Native.OGR_F_GetFieldIndex(Handle, Native.U(name));
            if (i < 0)
                throw new ApplicationException("No such field: '" + name + "'");
            return i;
        }

        /// <summary>The feature's geometry, or null; it keeps this feature alive.</summary>
        public Geometry GetGeometryRef()
        {
            return Geometry.Borrow(Native.OGR_F_GetGeometryRef(Handle), this);
        }

        /// <summary>Stores a copy of geom.</summary>
        public int SetGeometry(Geometry geom)
        {
            Native.Reset();
            return Native.Check(Native.OGR_F_SetGeometry(Handle, geom == null ? IntPtr.Zero : geom.Handle));
        }

        public void Dispose()
        {
            if (handle != IntPtr.Zero)
            {
                Native.OGR_F_Destroy(handle);
                handle = IntPtr.Zero;
            }
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// A geometry: owned when made by the caller (WKT, Clone), else a part of a feature or of
    /// another geometry, which it keeps alive.
    /// </summary>
    public class Geometry : IDisposable
    {
        private IntPtr handle;
        private readonly object parent;
        private readonly bool owned;

        private Geometry(IntPtr handle, object parent, bool owned)
        {
            this.handle = handle;
            this.parent = parent;
            this.owned = owned;
        }

        ~Geometry()
        {
            Dispose();
        }

        internal static Geometry Borrow(IntPtr handle, object parent)
        {
            return handle == IntPtr.Zero ? null : new Geometry(handle, parent, false);
        }

        internal static Geometry FromWkt(ref string wkt, SpatialReference reference)
        {
            IntPtr text = Native.Alloc(wkt);
            try
            {
                IntPtr cursor = text;
                IntPtr g;
                Native.Reset();
                int err = Native.OGR_G_CreateFromWkt(ref cursor, reference == null ? IntPtr.Zero : reference.Handle, out g);
                wkt = Native.S(cursor);
                Native.Check();
                if (err != 0 || g == IntPtr.Zero)
                    throw new ApplicationException("OGR Error: Corrupt data");
                return new Geometry(g, null, true);
            }
            finally
            {
                Marshal.FreeHGlobal(text);
            }
        }

        internal IntPtr Handle
        {
            get
            {
                if (handle == IntPtr.Zero)
                    throw new ObjectDisposedException("Geometry");
                return handle;
            }
        }

        /// <summary>A geometry read from WKT, owned by the caller.</summary>
        public static Geometry CreateFromWkt(string wkt)
        {
            return FromWkt(ref wkt, null);
        }

        /// <summary>A copy owned by the caller.</summary>
        public Geometry Clone()
        {
            Native.Reset();
            IntPtr h = Native.Check(Native.OGR_G_Clone(Handle));
            return h == IntPtr.Zero ? null : new Geometry(h, null, true);
        }

        public wkbGeometryType GetGeometryType()
        {
            // A type code outside the listed members comes back as an unnamed number, just as in
            // GetGeomType.
            return (wkbGeometryType)Native.OGR_G_GetGeometryType(Handle);
        }

        public int GetGeometryCount()
        {
            return Native.OGR_G_GetGeometryCount(Handle);
        }

        /// <summary>Part i (ring, member), or null; it keeps this geometry alive.</summary>
        public Geometry GetGeometryRef(int geom)
        {
            Native.Reset();
            return Borrow(Native.Check(Native.OGR_G_GetGeometryRef(Handle, geom)), this);
        }

        public int GetPointCount()
        {
            return Native.OGR_G_GetPointCount(Handle);
        }

        public double GetX(int point)
        {
            Native.Reset();
            double x = Native.OGR_G_GetX(Handle, point);
            Native.Check();
            return x;
        }

        public double GetY(int point)
        {
            Native.Reset();
            double y = Native.OGR_G_GetY(Handle, point);
            Native.Check();
            return y;
        }

        public void GetEnvelope(Envelope env)
        {
            Native.EnvelopeStruct e;
            Native.OGR_G_GetEnvelope(Handle, out e);
            env.Set(e);
        }

        public void AssignSpatialReference(SpatialReference reference)
        {
            Native.OGR_G_AssignSpatialReference(Handle, reference == null ? IntPtr.Zero : reference.Handle);
        }

        public int Transform(CoordinateTransformation trans)
        {
            Native.Reset();
            return Native.Check(Native.OGR_G_Transform(Handle, trans.Handle));
        }

        public int TransformTo(SpatialReference reference)
        {
            Native.Reset();
            return Native.Check(Native.OGR_G_TransformTo(Handle, reference.Handle));
        }

        public void Dispose()
        {
            if (owned && handle != IntPtr.Zero)
                Native.OGR_G_DestroyGeometry(handle);
            handle = IntPtr.Zero;
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>OGREnvelope: the bounding box filled by GetExtent and GetEnvelope.</summary>
    public class Envelope
    {
        public double MinX;
        public double MaxX;
        public double MinY;
        public double MaxY;

        internal void Set(Native.EnvelopeStruct e)
        {
            MinX = e.MinX;
            MaxX = e.MaxX;
            MinY = e.MinY;
            MaxY = e.MaxY;
        }
    }
}
