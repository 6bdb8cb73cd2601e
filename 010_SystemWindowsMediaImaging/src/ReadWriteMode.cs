using System.Security;
using System.Windows;
using System.Windows.Media.Animation;
using System.Windows.Resources;
using System.Windows.Controls;

namespace System.Windows.Media.Imaging
{
    /// <summary>
    /// The read write mode dependening on the enabled features.
    /// </summary>
    public enum ReadWriteMode
    {
        /// <summary>
        /// Read only mode.
        /// </summary>
        ReadOnly,

        /// <summary>
        /// Read write mode.
        /// </summary>
        ReadWrite
    }
}
