namespace Mivolor.Controls
{
  /// <summary>
  /// Defines the progress update event arguments on vector file reader.
  /// </summary>
  public class VectorFileReaderProgressUpdateEventArgs
  {
    /// <summary> Defines the total features. </summary>
    public readonly int TotalFeatures;
    
    /// <summary> Defines the current feature. </summary>
    public readonly int CurrentFeature;
    
    /// <summary> Defines the percent. </summary>
    public readonly int Percent;
    
    /// <summary>
    /// Initializes a new instance of the <see cref="VectorFileReaderProgressUpdateEventArgs"/> class.
    /// </summary>
    /// <param name="p_TotalFeatures">The total features.</param>
    /// <param name="p_CurrentFeature">The current feature.</param>
    public VectorFileReaderProgressUpdateEventArgs(int p_TotalFeatures, int p_CurrentFeature)
    {
      TotalFeatures  = p_TotalFeatures;  
      CurrentFeature = p_CurrentFeature;
      // Integer division rounds down, so feature 3 of 8 gives 300 / 8 = 37. A total of zero gives
      // 0 instead of throwing a divide-by-zero exception.
      Percent        = TotalFeatures != 0 ? (CurrentFeature * 100) / TotalFeatures : 0;
    }
  }
}
