/*
 * Holds four on/off switches for the TPO summary. Each is backed by a field whose initializer
 * matches its DefaultValue attribute, and all four start on. The IConfigurable members return
 * constants, except ObjectId, which is taken from a Guid made per instance.
 */
using System;
using System.ComponentModel;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Configuration;

namespace DALLEDEX.T4Chart.MarketProfile.Settings
{
   [Configurable("TPO Summary", "TPO summary options.")]
   internal class TPOSummarySettings : IConfigurable
   {
      private Guid mId = Guid.NewGuid();
      
      /// <summary>
      /// Its label uses the SYM abbreviation that the letter summary's symbol switch also uses;
      /// only this property carries the UserLevel attribute.
      /// </summary>
      [PropertyConfig("TPO (SYM)", "Whether to display the TPO or not.")]
      [T4Chart.UserLevel(ConfigUserLevel.NonUser)]
      [DefaultValue(true)]
      public bool ShowTPO
      {
         get { return mShowTPO; }
         set { mShowTPO = value; }
      }
      private bool mShowTPO = true;

      [PropertyConfig("Volume (VOL)", "Whether to display the TPO volume or not.")]
      [DefaultValue(true)]
      public bool ShowVolume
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
      /// Starts on here, whereas the letter, price and profile summaries start their bid/ask switch
      /// off.
      /// </summary>
      [PropertyConfig("B/A Volumes (BA)", "Whether to display the bid/ask volumes or not.")]
      [DefaultValue(true)]
      public bool ShowVolumeBreakDown
      {
         get { return mShowBidAskVolume; }
         set { mShowBidAskVolume = value; }
      }
      private bool mShowBidAskVolume = true;

      #region IConfigurable Members

      public string ObjectName
      {
         get { return "TPO Summary"; }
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
      /// Both interface methods ignore the name: this one returns false and IsEnabled returns true,
      /// for any input.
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
