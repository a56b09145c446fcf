/*
 * Supplies one process-wide set of MiniMarket display settings: a fixed font, button colors and a
 * group of colors read from the current Theme. The static constructor builds Instance once, and
 * the private constructor prevents other copies, so every caller shares the same Font and
 * ButtonProperties objects. The color properties hold no state of their own and look up the theme
 * on every read, so a theme change shows on the next paint.
 */
using System;

using System.Drawing;



using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.MiniMarket
{
    [Configurable("Display Properties", "")]
    public class DisplayProperties : IConfigurable
    {
        public static readonly DisplayProperties Instance;
        static DisplayProperties()
        {
            Instance = new DisplayProperties();
        }

        private Guid mId = Guid.NewGuid();

        public ButtonProperties ButtonColors = new ButtonProperties();

        public Font DisplayFont = new Font("Microsoft Sans Serif", 8.0f, FontStyle.Regular);
        private DisplayProperties()
        {

        }

		#region IConfigurable Members
        public Color BackgroundColor => Theme.Instance.Styles.GridDisplay.BackColor;


        public Color BidColor => Theme.Instance.Styles.BidDisplay.AlternateBackColor;

        public Color BidBackgroundColor => Theme.Instance.Styles.BidDisplay.BackColor;

        public Color OfferColor => Theme.Instance.Styles.OfferDisplay.AlternateBackColor;

        public Color PositiveValColor => Theme.Instance.Styles.PositiveDisplay.FontColor;

        public Color NegativeValColor => Theme.Instance.Styles.NegativeDisplay.FontColor;

        /// <summary>
        /// Reads the same style as BidBackgroundColor, so each implied bid and offer color always
        /// matches its plain bid or offer counterpart.
        /// </summary>
        public Color ImpliedBidBackgroundColor => Theme.Instance.Styles.BidDisplay.BackColor; 

        public Color ImpliedBidColor => Theme.Instance.Styles.BidDisplay.AlternateBackColor;

        public Color ImpliedOfferBackgroundColor => Theme.Instance.Styles.OfferDisplay.BackColor; 

        public Color ImpliedOfferColor => Theme.Instance.Styles.OfferDisplay.AlternateBackColor;

        public Color OfferBackgroundColor => Theme.Instance.Styles.OfferDisplay.BackColor; 

        public Color CellBorderColor => Theme.Instance.Styles.GridDisplay.BorderColor; 

        public Color HeaderColor => Theme.Instance.Styles.FlatStyleDisplay.BackColor; 

        public Color TextColor => Theme.Instance.Styles.FlatStyleDisplay.FontColor; 

        public string ObjectName
        {
            get
            {
                return "General Display Properties";
            }
        }

        /// <summary>
        /// Built from a Guid made once per instance, and there is only one instance, so this id
        /// stays fixed for the life of the process.
        /// </summary>
        public string ObjectId
        {
            get
            {
                return mId.ToString();
            }
        }


        public string Category
        {
            get
            {
                return "Display";
            }
        }

        /// <summary>
        /// No property is filtered out, and IsEnabled below reports every property as enabled.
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
