/*
 * Holds thirteen on/off switches for the profile summary, covering the counts, levels, ranges and
 * volumes named in each PropertyConfig label. Each switch is a plain property over a private field
 * whose initializer matches its DefaultValue attribute: nine start on and four start off. Unlike
 * the letter, price and TPO summaries, no property here has a UserLevel attribute. The
 * IConfigurable members return constants, except ObjectId, which comes from a Guid made once per
 * instance.
 */
using System;
using System.ComponentModel;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.MarketProfile.Settings
{
   [Configurable("Profile Summary", "Profile summary options.")]
   internal class ProfileSummarySettings : IConfigurable
   {
      /// <summary>
      /// Created once per instance; ObjectId is its string form, so ids differ between instances.
      /// </summary>
      private Guid mId = Guid.NewGuid();

      [PropertyConfig("TPO Count (nTPO)", "Whether to display the profile TPO count or not.")]
      [DefaultValue(true)]
      public bool ShowTPOCount
      {
         get { return mShowTPOCount; }
         set { mShowTPOCount = value; }
      }
      private bool mShowTPOCount = true;

      [PropertyConfig("Trade Facilitation Factor (TFF)", "Whether to display the profile Trade Facilitation Factor or not.")]
      [DefaultValue(true)]
      public bool ShowTFF
      {
         get { return mShowTFF; }
         set { mShowTFF = value; }
      }
      private bool mShowTFF = true;

      [PropertyConfig("Point of Control (POC)", "Whether to display the profile Point of Control or not.")]
      [DefaultValue(true)]
      public bool ShowPOC
      {
         get { return mShowPOC; }
         set { mShowPOC = value; }
      }
      private bool mShowPOC = true;

      /// <summary>
      /// The property ShowTPOsAbvoeBelowPOC and its field mShowTPOsAboveBelowPOC are spelled
      /// differently, so anything that looks the property up by name must use the property's
      /// spelling.
      /// </summary>
      [PropertyConfig("TPOs Above/Below POC", "Whether to display the number of TPOs above/below POC or not.")]
      [DefaultValue(true)]
      public bool ShowTPOsAbvoeBelowPOC
      {
         get { return mShowTPOsAboveBelowPOC; }
         set { mShowTPOsAboveBelowPOC = value; }
      }
      private bool mShowTPOsAboveBelowPOC = true;

      /// <summary>
      /// Starts off, while the POC switch above starts on.
      /// </summary>
      [PropertyConfig("Volume POC (POCvo)", "Whether to display the profile Volume Point of Control or not.")]
      [DefaultValue(false)]
      public bool ShowPOCvo
      {
         get { return mShowPOCvo; }
         set { mShowPOCvo = value; }
      }
      private bool mShowPOCvo = false;

      /// <summary>
      /// Backed by mShowRF, and ShowVolatility is backed by mShowVLT, so field names do not follow
      /// the property names.
      /// </summary>
      [PropertyConfig("Rotation Factor (RF)", "Whether to display the profile Rotation Factor or not.")]
      [DefaultValue(true)]
      public bool ShowRotationFactor
      {
         get { return mShowRF; }
         set { mShowRF = value; }
      }
      private bool mShowRF = true;

      [PropertyConfig("Volatility (VLT)", "Whether to display the profile Volatility or not.")]
      [DefaultValue(true)]
      public bool ShowVolatility
      {
         get { return mShowVLT; }
         set { mShowVLT = value; }
      }
      private bool mShowVLT = true;

      [PropertyConfig("High/Low (HL)", "Whether to display the high/low prices of the profile or not.")]
      [DefaultValue(false)]
      public bool ShowHighLow
      {
         get { return mShowHighLow; }
         set { mShowHighLow = value; }
      }
      private bool mShowHighLow = false;

      [PropertyConfig("Value Area High/Low (VAH/L)", "Whether to display the high/low prices of the value area.")]
      [DefaultValue(true)]
      public bool ShowValueAreaHighLow
      {
         get { return mShowValueAreaHighLow; }
         set { mShowValueAreaHighLow = value; }
      }
      private bool mShowValueAreaHighLow = true;

      [PropertyConfig("Price Range (RNG)", "Whether to display the profile price range or not.")]
      [DefaultValue(true)]
      public bool ShowRNG
      {
         get { return mShowRNG; }
         set { mShowRNG = value; }
      }
      private bool mShowRNG = true;

      [PropertyConfig("Volume (VOL)", "Whether to display the profile volume or not.")]
      [DefaultValue(true)]
      public bool ShowVOL
      {
         get { return mShowVOL; }
         set { mShowVOL = value; }
      }
      private bool mShowVOL = true;
      
      /// <summary>
      /// Delta starts off in this summary, while the letter, price and TPO summaries start it on.
      /// </summary>
      [PropertyConfig("Delta (D)", "Whether to display the delta or not.")]
      [DefaultValue(false)]
      public bool ShowDelta
      {
         get { return mShowDelta; }
         set { mShowDelta = value; }
      }
      private bool mShowDelta = false;

      /// <summary>
      /// Backed by mShowBidAskVolume, as in the other summary settings classes.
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

      /// <summary>
      /// A fixed display name that matches the first argument of the Configurable attribute on the
      /// class.
      /// </summary>
      public string ObjectName
      {
         get { return "Profile Summary"; }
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
      /// Returns false for every name, null included, since the argument is never read; IsEnabled
      /// below likewise returns true for every name.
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
