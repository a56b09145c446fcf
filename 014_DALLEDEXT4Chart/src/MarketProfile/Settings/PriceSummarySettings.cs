/*
 * Holds five on/off switches for the price summary. Each is a property whose DefaultValue
 * attribute agrees with its field initializer. The IConfigurable members return constants, except
 * ObjectId, which comes from a Guid made once per instance. FilterProperty returns false and
 * IsEnabled returns true, whatever name they are given.
 */
using System;
using System.ComponentModel;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Configuration;

namespace DALLEDEX.T4Chart.MarketProfile.Settings
{
   [Configurable("Price Summary", "Price summary options.")]
   internal class PriceSummarySettings : IConfigurable
   {
      private Guid mId = Guid.NewGuid();

      /// <summary>
      /// The only property here with the UserLevel attribute.
      /// </summary>
      [PropertyConfig("Price (PRC)", "Whether to display the current price or not.")]
      [T4Chart.UserLevel(ConfigUserLevel.NonUser)]
      [DefaultValue(true)]
      public bool ShowCurrentPrice
      {
         get { return mShowCurrentPrice; }
         set { mShowCurrentPrice = value; }
      }
      private bool mShowCurrentPrice = true;

      [PropertyConfig("TPO Count (nTPO)", "Whether to display the price TPO count or not.")]
      [DefaultValue(true)]
      public bool ShowTPOCount
      {
         get { return mShowTPOCount; }
         set { mShowTPOCount = value; }
      }
      private bool mShowTPOCount = true;

      [PropertyConfig("Volume (VOL)", "Whether to display the volume at the current price or not.")]
      [DefaultValue(true)]
      public bool ShowVolume
      {
         get { return mShowVolume; }
         set { mShowVolume = value; }
      }
      private bool mShowVolume = true;
      
      [PropertyConfig("Delta (D)", "Whether to display the delta at the current price or not.")]
      [DefaultValue(true)]
      public bool ShowDelta
      {
         get { return mShowDelta; }
         set { mShowDelta = value; }
      }
      private bool mShowDelta = true;

      /// <summary>
      /// Reads and writes mShowBidAskVolume; it starts off, unlike the other four switches.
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
         get { return "Price Summary"; }
      }

      /// <summary>
      /// Each instance gets a new Guid, so any two instances, and any two runs, report different
      /// ids.
      /// </summary>
      public string ObjectId
      {
         get { return mId.ToString(); }
      }

      public string Category
      {
         get { return "Summaries"; }
      }

      /// <summary>
      /// Both methods ignore the property name, so adding a property needs no change to them.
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
