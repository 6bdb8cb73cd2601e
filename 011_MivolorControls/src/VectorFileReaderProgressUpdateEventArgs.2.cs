/*
 * Holds a feature-reading progress snapshot: total, current index and a whole-number percentage
 * fixed at construction.
 */
namespace Mivolor.Controls
{
    public class VectorFileReaderProgressUpdateEventArgs
    {
        public readonly int TotalFeatures;
        public readonly int CurrentFeature;
        public readonly int Percent;

        public VectorFileReaderProgressUpdateEventArgs(int p_TotalFeatures, int p_CurrentFeature)
        {
            TotalFeatures = p_TotalFeatures;
            CurrentFeature = p_CurrentFeature;
            // Integer division truncates, so 7 of 9 gives 700/9 = 77; a zero total throws
            // DivideByZeroException.
            Percent = (CurrentFeature * 100 / TotalFeatures);
        }
    }
}
