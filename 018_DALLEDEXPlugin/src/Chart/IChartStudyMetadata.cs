using System.ComponentModel;

namespace DALLEDEX.Plugin.Chart
{
    /// <summary>
    /// Studies are grouped by this category. Overlay and Underlay take the implicit values 0 and 1.
    /// The others have explicit values, so adding a member in between does not shift them.
    /// Description supplies the display text.
    /// </summary>
    public enum StudyCategory
    {
        Overlay,
        Underlay,
        [Description("Price and Volume")] PriceAndVolume = 20,
        [Description("Money Flow")] MoneyFlow = 30,
        Oscillator = 40,
        Volatility = 50,
        Other = 99,
        [Description("Pivot Points")] PivotPoints = 60
}

   /// <summary>
   /// Describes study metadata.
   /// </summary>
    public interface IChartStudyMetadata
    {
      /// <summary>
      /// Gets the unique ID of a study.
      /// </summary>
      string UniqueID { get; }

      /// <summary>
      /// Gets the mnemonic code of the study.
      /// </summary>
      string Mnemonic { get; }

      /// <summary>
      /// Gets the user-friendly name of the study.
      /// </summary>
      string Name { get; }

      /// <summary>
      /// Gets the user-friendly description of the study.
      /// </summary>
      string Description { get; }
      
      /// <summary>
      /// Gets the category of the study.
      /// </summary>
      StudyCategory Category { get; }
   }
}
