/*
 * Holds one ladder column's ID, caption, width, visibility and back colour. Built-in columns take
 * their ID from the ColumnType name and custom ones from an explicit string, and ColumnType maps
 * the ID back to the enum.
 */
using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
    internal class Column
    {
        readonly String mColID;

        int mWidth;
        String mCaption;
        bool mVisible=true;
        readonly bool mIsCustom = false;
        System.Drawing.Color mBkgColor = System.Drawing.Color.Empty;

        /// <summary>
        /// Built-in column: the ID is the enum name, the column starts visible, and BackColor stays
        /// Color.Empty.
        /// </summary>
        public Column(DALLEDEX.T4Controls.MarketLadder.ColumnType id, String caption, int width)
        {
            this.mColID = id.ToString();
            mCaption = caption;
            this.mWidth = width;
            this.mIsCustom = false;
        }

        public Column(String id,String caption,int width,bool visible,System.Drawing.Color bkg)
        {
            this.mColID = id;
            this.mCaption = caption;
            mWidth = width;
            mIsCustom = true;
            this.mVisible = visible;
            this.mBkgColor = bkg;
        }

        public String ID
        {
            get { return (this.mColID); }
        }

        /// <summary>
        /// Parses the ID back to the enum and falls back to Custom when it does not parse.
        /// Enum.TryParse also accepts numeric strings, and a custom column whose ID equals an enum
        /// name yields that type rather than Custom.
        /// </summary>
        public DALLEDEX.T4Controls.MarketLadder.ColumnType ColumnType
        {
            get
            {
                ColumnType ct;
                if (Enum.TryParse(this.ID, out ct))
                {
                    return (ct);
                }
                return (DALLEDEX.T4Controls.MarketLadder.ColumnType.Custom);
            }
        }

        public bool IsCustom
        {
            get { return (this.mIsCustom); }
        }

        public String Caption
        {
            get { return (this.mCaption); }
            set { this.mCaption = value; }
        }

        public int Width
        {
            get { return (this.mWidth); }
            set { this.mWidth = value; }
        }

        public bool Visible
        {
            get { return (this.mVisible); }
            set { this.mVisible = value; }
        }

        public System.Drawing.Color BackColor
        {
            get { return (this.mBkgColor); }
        }
    }
}
