/*
 * Holds four on/off switches, one each for the profile, price, letter and TPO summaries. All four
 * start on, matching their DefaultValue attributes. The IConfigurable members return constants,
 * except ObjectId, which comes from a Guid made once per instance.
 */
using System;
using System.ComponentModel;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.MarketProfile.Settings
{
   [Configurable("General Summary", "General summary options.")]
   internal class SummarySettings : IConfigurable
   {
      /// <summary>
      /// Never reassigned, so an instance keeps the same ObjectId for its lifetime, while separate
      /// instances get different ones.
      /// </summary>
      private Guid mId = Guid.NewGuid();

      [PropertyConfig("Show Profile Summary", "Whether to display the profile summary or not.")]
      [DefaultValue(true)]
      public bool ShowProfileSummary
      {
         get { return mShowProfileSummary; }
         set { mShowProfileSummary = value; }
      }
      private bool mShowProfileSummary = true;

      [PropertyConfig("Show Price Summary", "Whether to display the price summary or not.")]
      [DefaultValue(true)]
      public bool ShowPriceSummary
      {
         get { return mShowPriceSummary; }
         set { mShowPriceSummary = value; }
      }
      private bool mShowPriceSummary = true;

      [PropertyConfig("Show Letter Summary", "Whether to display the letter summary or not.")]
      [DefaultValue(true)]
      public bool ShowLetterSummary
      {
         get { return mShowLetterSummary; }
         set { mShowLetterSummary = value; }
      }
      private bool mShowLetterSummary = true;

      [PropertyConfig("Show TPO Summary", "Whether to display the TPO summary or not.")]
      [DefaultValue(true)]
      public bool ShowTPOSummary
      {
         get { return mShowTPOSummary; }
         set { mShowTPOSummary = value; }
      }
      private bool mShowTPOSummary = true;

      #region IConfigurable Members

      public string ObjectName
      {
         get { return "General Summary"; }
      }

      public string ObjectId
      {
         get { return mId.ToString(); }
      }

      /// <summary>
      /// The same category string as the other summary settings classes, so all five report
      /// "Summaries".
      /// </summary>
      public string Category
      {
         get { return "Summaries"; }
      }

      /// <summary>
      /// Ignores the name and returns false for any input.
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
