// Stand-in for CALTALOR.QUAVENIA of the imaging SDK, which can't be had: the SDK's static API and
// the receivers that carry native results back to the wrappers. The work is done by the plain
// engine in QuaveniaEngine.cs, which refuses every licence.
using System;
using System.Drawing;

namespace CALTALOR
{
    /// <summary>
    /// Static API of the SDK.
    /// </summary>
    public static class QUAVENIA
    {
        /// <summary>
        /// Reads a licence file and registers its licences. For each licence the receiver gets
        /// its attributes and then a "result" code, which closes that licence.
        /// </summary>
        /// <returns>BL_SUCCESS when every licence of the file was accepted; otherwise an error type.</returns>
        public static BLerror AddLicenseFile(string path, BAttributesReceiver receiver)
        {
            return QuaveniaEngine.AddLicenseFile(path, receiver);
        }

        /// <summary>
        /// Forgets every registered licence.
        /// </summary>
        public static void ClearAllLicenses()
        {
            QuaveniaEngine.ClearAllLicenses();
        }

        /// <summary>
        /// Identifier of this machine, as licences name it.
        /// </summary>
        public static string GetMachineID()
        {
            return QuaveniaEngine.GetMachineID();
        }

        /// <summary>
        /// Domain that DOMAIN licences are checked against.
        /// </summary>
        public static string GetDomainName()
        {
            return Environment.UserDomainName;
        }

        /// <summary>
        /// Receives one image from the SDK.
        /// </summary>
        public class PrivateImageReceiver
        {
            public Bitmap Bitmap;

            public void Clear()
            {
                Bitmap = null;
            }
        }

        /// <summary>
        /// Receives an image area: a line buffer the SDK writes through, and the finished bitmap.
        /// </summary>
        public class PrivateBImage
        {
            public byte[] line;
            public SWIGTYPE_p_unsigned_char linePtr;
            public Bitmap bitmap;

            public PrivateBImage(int lineLength)
            {
                line = new byte[lineLength];
            }
        }

        /// <summary>
        /// Passes the SDK's attribute callbacks on to a caller's receiver.
        /// </summary>
        public class PrivateAttributesReceiver : BAttributesReceiver
        {
            private BAttributesReceiver _receiver;

            public PrivateAttributesReceiver(BAttributesReceiver receiver)
            {
                _receiver = receiver;
            }

            public override void SetAttribute(string varname, string[] value) { _receiver.SetAttribute(varname, value); }
            public override void SetAttribute(string varname, double[] value) { _receiver.SetAttribute(varname, value); }
            public override void SetAttribute(string varname, int[] value) { _receiver.SetAttribute(varname, value); }
            public override void SetAttribute(string varname, byte[] value) { _receiver.SetAttribute(varname, value); }
            public override void SetAttribute(string varname, bool[] value) { _receiver.SetAttribute(varname, value); }
        }

        /// <summary>
        /// Keeps the last array of doubles the SDK sent.
        /// </summary>
        public class PrivateDoubleArrayReceiver : BAttributesReceiver
        {
            public double[] DoubleArray = new double[0];

            public void Clear()
            {
                DoubleArray = new double[0];
            }

            public override void SetAttribute(string varname, double[] value) { DoubleArray = value; }
            public override void SetAttribute(string varname, string[] value) { }
            public override void SetAttribute(string varname, int[] value) { }
            public override void SetAttribute(string varname, byte[] value) { }
            public override void SetAttribute(string varname, bool[] value) { }
        }
    }
}
