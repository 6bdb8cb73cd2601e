// Stand-in for CALTALOR.BAttributesReceiver of the imaging SDK, which can't be had.
namespace CALTALOR
{
    /// <summary>
    /// Receives named attributes from the SDK through successive callbacks while a call runs.
    /// </summary>
    public abstract class BAttributesReceiver
    {
        public abstract void SetAttribute(string varname, string[] value);
        public abstract void SetAttribute(string varname, double[] value);
        public abstract void SetAttribute(string varname, int[] value);
        public abstract void SetAttribute(string varname, byte[] value);
        public abstract void SetAttribute(string varname, bool[] value);
    }
}
