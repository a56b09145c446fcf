/*
 * Holds six on/off switches for the letter summary. Each switch is a property with a display
 * label, a description and a DefaultValue that matches its field initializer. The IConfigurable
 * members return fixed values: the name, the shared "Summaries" category, no filtered property and
 * every property enabled. Each instance carries its own random id, so two instances never report
 * the same ObjectId.
 */
using System;
using System.ComponentModel;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Configuration;

namespace DALLEDEX.T4Chart.MarketProfile.Settings
{
   [Configurable("Letter Summary", "Letter summary options.")]
   internal class LetterSummarySettings : IConfigurable
   {
      /// <summary>
      /// Generated once per instance and never reassigned; ObjectId returns its string form.
      /// </summary>
      private Guid mId = Guid.NewGuid();

      /// <summary>
      /// The only property in this class with the UserLevel attribute.
      /// </summary>
      [PropertyConfig("Symbol (SYM)", "Whether to display the symbol or not.")]
      [T4Chart.UserLevel(ConfigUserLevel.NonUser)]
      [DefaultValue(true)]
      public bool ShowSymbol
      {
         get { return mShowSymbol; }
         set { mShowSymbol = value; }
      }
      private bool mShowSymbol = true;

      [PropertyConfig("High/Low (HL)", "Whether to display the high/low prices of the profile or not.")]
      [DefaultValue(false)]
      public bool ShowHighLow
      {
         get { return mShowHighLow; }
         set { mShowHighLow = value; }
      }
      private bool mShowHighLow = false;

      [PropertyConfig("Price Range (RNG)", "Whether to display the letter price range or not.")]
      [DefaultValue(true)]
      public bool ShowPriceRange
      {
         get { return mShowPriceRange; }
         set { mShowPriceRange = value; }
      }
      private bool mShowPriceRange = true;

      /// <summary>
      /// Backed by mShowVolume; the property and field names differ, so a rename has to cover both.
      /// </summary>
      [PropertyConfig("Volume (VOL)", "Whether to display the symbol volume or not.")]
      [DefaultValue(true)]
      public bool ShowTVolume
      {
         get { return mShowVolume; }
         set { mShowVolume = value; }
      }
      private bool mShowVolume = true;
      
      [PropertyConfig("Delta (D)", "Whether to display the delta or not.")]
      [DefaultValue(true)]
      public bool ShowDelta
      {
         get { return mShowDelta; }
         set { mShowDelta = value; }
      }
      private bool mShowDelta = true;

      /// <summary>
      /// Backed by mShowBidAskVolume; it starts off here, as it does in the price and profile
      /// summaries.
      /// </summary>
      [PropertyConfig("B/A Volumes (BA)", "Whether to display the bid/ask volumes or not.")]
      [DefaultValue(false)]
      public bool ShowVolumeBreakDown
      {
         get { return mShowBidAskVolume; }
         set { mShowBidAskVolume = value; }
      }
      private bool mShowBidAskVolume = false;

      #region IConfigurable Members

      public string ObjectName
      {
         get { return "Letter Summary"; }
      }

      public string ObjectId
      {
         get { return mId.ToString(); }
      }

      public string Category
      {
         get { return "Summaries"; }
      }

      /// <summary>
      /// Ignores its argument and returns false for any name, null included.
      /// </summary>
      public bool FilterProperty(string propertyname)
      {
         return false;
      }

      public bool IsEnabled(string propertyname)
      {
         return true;
      }

      #endregion
   }
}
