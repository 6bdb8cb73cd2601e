// Stand-in for GDAL's C# spatial reference bindings (namespace OSGeo.OSR, osr_csharp): the members
// that the program calls, in the GDAL 1.x signatures it uses, each calling GDAL's C API (Native.cs).
// Axes are in the traditional GIS order (longitude, latitude), as set once in Native.
using System;
using System.Runtime.InteropServices;

namespace OSGeo.OSR
{
    /// <summary>Module class of the OSR bindings (only named by the program).</summary>
    public static class Osr
    {
    }

    /// <summary>A coordinate system, released by Dispose (or by the collector).</summary>
    public class SpatialReference : IDisposable
    {
        private IntPtr handle;

        /// <summary>A system read from WKT; an empty string gives an empty system to import into.</summary>
        public SpatialReference(string wkt)
        {
            Native.Reset();
            handle = Native.Check(Native.OSRNewSpatialReference(Native.U(wkt)));
            if (handle == IntPtr.Zero)
                throw new ApplicationException("OSRNewSpatialReference failed");
        }

        private SpatialReference(IntPtr handle)
        {
            this.handle = handle;
        }

        ~SpatialReference()
        {
            Dispose();
        }

        /// <summary>
        /// Wraps a system that belongs to another object; it takes a reference of its own, so it
        /// stays valid after its owner is gone.
        /// </summary>
        internal static SpatialReference Borrow(IntPtr handle)
        {
            if (handle == IntPtr.Zero)
                return null;
            Native.OSRReference(handle);
            return new SpatialReference(handle);
        }

        internal IntPtr Handle
        {
            get
            {
                if (handle == IntPtr.Zero)
                    throw new ObjectDisposedException("SpatialReference");
                return handle;
            }
        }

        public int ImportFromEPSG(int arg)
        {
            Native.Reset();
            return Native.Check(Native.OSRImportFromEPSG(Handle, arg));
        }

        public int ImportFromProj4(string ppszInput)
        {
            Native.Reset();
            return Native.Check(Native.OSRImportFromProj4(Handle, Native.U(ppszInput)));
        }

        /// <summary>
        /// Reads WKT; ppszInput is left holding the text after the definition. GDAL 3 renames the
        /// nodes of ESRI WKT (datums named "D_...") to EPSG names; they are turned back, so the
        /// definition keeps the names it was written with, as with the 1.x bindings.
        /// </summary>
        public int ImportFromWkt(ref string ppszInput)
        {
            bool esri = ppszInput != null && ppszInput.Contains("DATUM[\"D_");
            IntPtr text = Native.Alloc(ppszInput);
            try
            {
                IntPtr cursor = text;
                Native.Reset();
                int err = Native.OSRImportFromWkt(Handle, ref cursor);
                ppszInput = Native.S(cursor);
                Native.Check();
                if (err == 0 && esri)
                    Native.OSRMorphToESRI(Handle);
                return Native.Check(err);
            }
            finally
            {
                Marshal.FreeHGlobal(text);
            }
        }

        public int ExportToWkt(out string argout)
        {
            IntPtr p;
            Native.Reset();
            int err = Native.OSRExportToWkt(Handle, out p);
            argout = Native.Take(p);
            return Native.Check(err);
        }

        public int ExportToPrettyWkt(out string argout, int simplify)
        {
            IntPtr p;
            Native.Reset();
            int err = Native.OSRExportToPrettyWkt(Handle, out p, simplify);
            argout = Native.Take(p);
            return Native.Check(err);
        }

        public int ExportToProj4(out string argout)
        {
            IntPtr p;
            Native.Reset();
            int err = Native.OSRExportToProj4(Handle, out p);
            argout = Native.Take(p);
            return Native.Check(err);
        }

        /// <summary>The value of child iChild of the node named name, or null.</summary>
        public string GetAttrValue(string name, int child)
        {
            Native.Reset();
            return Native.S(Native.OSRGetAttrValue(Handle, Native.U(name), child));
        }

        /// <summary>The authority code of the node (null for the root), or null.</summary>
        public string GetAuthorityCode(string target_key)
        {
            Native.Reset();
            return Native.S(Native.OSRGetAuthorityCode(Handle, Native.U(target_key)));
        }

        /// <summary>
        /// Sets the authority of the node. GDAL 3 keeps the code that a definition from its
        /// database carries (EPSG 3785 stays 3857); the 1.x library replaced it, so for the root
        /// node the code is written into the WKT and read back.
        /// </summary>
        public int SetAuthority(string pszTargetKey, string pszAuthority, int nCode)
        {
            Native.Reset();
            int err = Native.Check(Native.OSRSetAuthority(Handle, Native.U(pszTargetKey), Native.U(pszAuthority), nCode));
            string wkt;
            if (err != 0 || GetAuthorityCode(pszTargetKey) == nCode.ToString() || ExportToWkt(out wkt) != 0)
                return err;
            int last = wkt.LastIndexOf("AUTHORITY[");
            if (!wkt.StartsWith(pszTargetKey + "[") || last < 0)
                return err;
            IntPtr text = Native.Alloc(wkt.Substring(0, last) + "AUTHORITY[\"" + pszAuthority + "\",\"" + nCode + "\"]]");
            try
            {
                IntPtr cursor = text;
                Native.Reset();
                return Native.Check(Native.OSRImportFromWkt(Handle, ref cursor));
            }
            finally
            {
                Marshal.FreeHGlobal(text);
            }
        }

        /// <summary>1 when both describe the same system.</summary>
        public int IsSame(SpatialReference rhs)
        {
            Native.Reset();
            return Native.OSRIsSame(Handle, rhs.Handle);
        }

        /// <summary>0 when the definition is valid, an OGR error code otherwise.</summary>
        public int Validate()
        {
            Native.Reset();
            return Native.OSRValidate(Handle);
        }

        public void Dispose()
        {
            if (handle != IntPtr.Zero)
            {
                Native.OSRRelease(handle);
                handle = IntPtr.Zero;
            }
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>A transformation between two systems, destroyed by Dispose (or by the collector).</summary>
    public class CoordinateTransformation : IDisposable
    {
        private IntPtr handle;

        public CoordinateTransformation(SpatialReference src, SpatialReference dst)
        {
            Native.Reset();
            handle = Native.Check(Native.OCTNewCoordinateTransformation(src.Handle, dst.Handle));
            if (handle == IntPtr.Zero)
                throw new ApplicationException("OCTNewCoordinateTransformation failed");
        }

        ~CoordinateTransformation()
        {
            Dispose();
        }

        internal IntPtr Handle
        {
            get
            {
                if (handle == IntPtr.Zero)
                    throw new ObjectDisposedException("CoordinateTransformation");
                return handle;
            }
        }

        /// <summary>
        /// Transforms inout (x, y and, when present, z) in place. A point that cannot be
        /// transformed comes back as PROJ leaves it (infinite), as the 1.x bindings did.
        /// </summary>
        public void TransformPoint(double[] inout)
        {
            double[] x = { inout[0] };
            double[] y = { inout[1] };
            double[] z = { inout.Length > 2 ? inout[2] : 0 };
            Native.OCTTransform(Handle, 1, x, y, z);
            inout[0] = x[0];
            inout[1] = y[0];
            if (inout.Length > 2)
                inout[2] = z[0];
        }

        /// <summary>Transforms (x, y, z) into argout[0..2].</summary>
        public void TransformPoint(double[] argout, double x, double y, double z)
        {
            double[] xs = { x };
            double[] ys = { y };
            double[] zs = { z };
            Native.OCTTransform(Handle, 1, xs, ys, zs);
            argout[0] = xs[0];
            argout[1] = ys[0];
            argout[2] = zs[0];
        }

        /// <summary>Transforms the first nCount points of x, y, z in place.</summary>
        public void TransformPoints(int nCount, double[] x, double[] y, double[] z)
        {
            Native.OCTTransform(Handle, nCount, x, y, z);
        }

        public void Dispose()
        {
            if (handle != IntPtr.Zero)
            {
                Native.OCTDestroyCoordinateTransformation(handle);
                handle = IntPtr.Zero;
            }
            GC.SuppressFinalize(this);
        }
    }
}
