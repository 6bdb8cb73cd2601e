// Stand-in for href.Utils.EncodingTools (Windows MLang code page detection): the two detection
// members that the program calls, handing the work to UTF.Unknown's charset detector.
using System.Linq;
using System.Text;
using UtfUnknown;

namespace href.Utils
{
    /// <summary>Guesses the code page of a run of bytes.</summary>
    public static class EncodingTools
    {
        /// <summary>Up to maxEncodings candidate encodings, the likeliest first.</summary>
        public static Encoding[] DetectInputCodepages(byte[] input, int maxEncodings)
        {
            return CharsetDetector.DetectFromBytes(input).Details
                .Where(d => d.Encoding != null)
                .Select(d => Same(d.Encoding))
                .Take(maxEncodings)
                .ToArray();
        }

        /// <summary>The likeliest encoding, or null when there is no guess.</summary>
        public static Encoding DetectInputCodepage(byte[] input)
        {
            DetectionDetail best = CharsetDetector.DetectFromBytes(input).Detected;
            return best == null || best.Encoding == null ? null : Same(best.Encoding);
        }

        /// <summary>UTF-8 is handed back as Encoding.UTF8 itself, which callers compare by reference.</summary>
        private static Encoding Same(Encoding encoding)
        {
            return encoding.CodePage == Encoding.UTF8.CodePage ? Encoding.UTF8 : encoding;
        }
    }
}
