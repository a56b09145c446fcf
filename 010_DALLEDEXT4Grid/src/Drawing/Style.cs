/*
 * Holds one set of style values and records in Flags which of them were explicitly assigned. Every
 * property setter stores its value and ORs in the matching StyleFlags bit. CascadedStyle and
 * GetFont use this to tell an assigned value from a field default, such as the White background or
 * the 4-pixel margins. No value is checked here; GetFont decides what an empty family or a size of
 * zero or less means.
 */
using System.Drawing;

namespace DALLEDEX.T4Grid.Drawing
{
	/// <summary>
	/// IStyle implementation that allows specification of the desired styles
	/// </summary>
	
	public class Style : IStyle
	{
		private string mStyleName;
		/// <summary>
		/// Starts as StyleFlags.None, so a new Style reports nothing set, even though its getters
		/// return defaults.
		/// </summary>
		private StyleFlags mStyleFlags;
		
		private Color mBackColor = Color.White;
		private Color mForeColor = Color.Black;
		private string mFontFamily = string.Empty;
		/// <summary>
		/// Defaults to 0; GetFont treats a size of 0 or less as not given and keeps the base font
		/// size.
		/// </summary>
		private float mFontSize;
		/// <summary>
		/// Defaults to the zero value of FontStyle, which is Regular.
		/// </summary>
		private FontStyle mFontStyle;

		private int mMarginTop = 4;
		private int mMarginBottom = 4;
		private int mMarginLeft = 4;
		private int mMarginRight = 4;

		private TextAlignment mTextAlignment = TextAlignment.GeneralMiddle;
		private bool mWordWrap;
		private int mIndents;
		private int mSizeAdjs;

		
		//--------------------
		// Style
		//--------------------
		public Style(string name)
		{
			mStyleName = name;
		}


		//--------------------
		// Name
		//--------------------
		public string Name
		{
			get
			{
				return mStyleName;
			}
		}


		//--------------------
		// Flags
		//--------------------
		public StyleFlags Flags
		{
			get
			{
				return mStyleFlags;
			}
			// Assigning Flags replaces the whole record. It can mark defaults as set, or clear
			// bits for values already assigned, while the stored values stay as they are.
			set
			{
				mStyleFlags = value;
			}
		}
		
		//--------------------
		// BackColor
		//--------------------
		public Color BackColor
		{
			get
			{
				return mBackColor;
			}
			set
			{
				mBackColor = value;
				mStyleFlags |= StyleFlags.BackColor;
			}
		}

		//--------------------
		// ForeColor
		//--------------------
		public Color ForeColor
		{
			get
			{
				return mForeColor;
			}
			set
			{
				mForeColor = value;
				mStyleFlags |= StyleFlags.ForeColor;
			}
		}

		//--------------------
		// FontFamily
		//--------------------
		public string FontFamily
		{
			get
			{
				return mFontFamily;
			}
			set
			{
				mFontFamily = value;
				mStyleFlags |= StyleFlags.FontFamily;
			}
		}

		//--------------------
		// FontSize
		//--------------------
		public float FontSize
		{
			get
			{
				return mFontSize;
			}
			set
			{
				mFontSize = value;
				mStyleFlags |= StyleFlags.FontSize;
			}
		}

		//--------------------
		// FontStyle
		//--------------------
		public FontStyle FontStyle
		{
			get
			{
				return mFontStyle;
			}
			set
			{
				mFontStyle = value;
				mStyleFlags |= StyleFlags.FontStyle;
			}
		}

		//--------------------
		// MarginTop
		//--------------------
		public int MarginTop
		{
			get
			{
				return mMarginTop;
			}
			set
			{
				mMarginTop = value;
				mStyleFlags |= StyleFlags.MarginTop;
			}
		}

		//--------------------
		// MarginBottom
		//--------------------
		public int MarginBottom
		{
			get
			{
				return mMarginBottom;
			}
			set
			{
				mMarginBottom = value;
				mStyleFlags |= StyleFlags.MarginBottom;
			}
		}

		//--------------------
		// MarginLeft
		//--------------------
		public int MarginLeft
		{
			get
			{
				return mMarginLeft;
			}
			set
			{
				mMarginLeft = value;
				mStyleFlags |= StyleFlags.MarginLeft;
			}
		}

		//--------------------
		// MarginRight
		//--------------------
		public int MarginRight
		{
			get
			{
				return mMarginRight;
			}
			set
			{
				mMarginRight = value;
				mStyleFlags |= StyleFlags.MarginRight;
			}
		}

		//--------------------
		// AllMargins
		//--------------------
		public int AllMargins
		{
			set
			{
				// Writes all four margin fields at once and ORs in StyleFlags.Margins rather than
				// the four single margin bits; the property has no getter.
				mMarginTop = mMarginBottom = mMarginLeft = mMarginRight = value;
				mStyleFlags |= StyleFlags.Margins;
			}
		}


		//--------------------
		// TextAlignment
		//--------------------
		public TextAlignment TextAlignment
		{
			get
			{
				return mTextAlignment;
			}
			set
			{
				mTextAlignment = value;
				mStyleFlags |= StyleFlags.TextAlignment;
			}
		}

		//--------------------
		// WordWrap
		//--------------------
		public bool WordWrap
		{
			get
			{
				return mWordWrap;
			}
			set
			{
				mWordWrap = value;
				mStyleFlags |= StyleFlags.WordWrap;
			}
		}

		//--------------------
		// Indents
		//--------------------
		public int Indents
		{
			get
			{
				return mIndents;
			}
			set
			{
				// CascadedStyle sums Indents and SizeAdjs across layers instead of overriding
				// them, so this value is one layer's share, not the total.
				mIndents = value;
				mStyleFlags |= StyleFlags.Indents;
			}
		}

		//--------------------
		// SizeAdjs
		//--------------------
		public int SizeAdjs
		{
			get
			{
				return mSizeAdjs;
			}
			set
			{
				mSizeAdjs = value;
				mStyleFlags |= StyleFlags.SizeAdjs;
			}
		}
	}
}
