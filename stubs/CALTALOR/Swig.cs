// Stand-in for the SWIG pointer types (SWIGTYPE_p_*) and NatBDiscreteImage of the imaging SDK,
// which can't be had. A pointer type wraps an address of pinned memory that the engine reads or
// writes (QuaveniaEngine.cs).
using System;
using System.Runtime.InteropServices;

namespace CALTALOR
{
    /// <summary>
    /// Native-side enums of the discrete image.
    /// </summary>
    public class NatBDiscreteImage
    {
        public enum BLtransformationDirection
        {
            BL_TO_WORLD = 0,
            BL_TO_DISCRETE_IMAGE = 1,
            BL_TO_DISCRETE_IMAGE_3D = 2
        }
    }

    /// <summary>
    /// Address of pinned doubles.
    /// </summary>
    public class SWIGTYPE_p_double
    {
        private IntPtr _ptr;

        public SWIGTYPE_p_double(IntPtr cPtr, bool futureUse)
        {
            _ptr = cPtr;
        }

        internal double[] Read(int count)
        {
            double[] values = new double[count];
            Marshal.Copy(_ptr, values, 0, count);
            return values;
        }

        internal void Write(params double[] values)
        {
            Marshal.Copy(values, 0, _ptr, values.Length);
        }
    }

    /// <summary>
    /// Address of pinned ints.
    /// </summary>
    public class SWIGTYPE_p_int
    {
        private IntPtr _ptr;

        public SWIGTYPE_p_int(IntPtr cPtr, bool futureUse)
        {
            _ptr = cPtr;
        }

        internal void Write(int value)
        {
            Marshal.WriteInt32(_ptr, value);
        }
    }

    /// <summary>
    /// Address of pinned bytes.
    /// </summary>
    public class SWIGTYPE_p_unsigned_char
    {
        private IntPtr _ptr;

        public SWIGTYPE_p_unsigned_char(IntPtr cPtr, bool futureUse)
        {
            _ptr = cPtr;
        }
    }
}
