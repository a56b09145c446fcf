/*
 * Resolves style properties across a stack of IStyle layers, where a layer contributes a property
 * only when its Flags mark that property as set. Stack<T> enumerates from the most recently pushed
 * layer, so for most properties the topmost layer that sets it wins, and a property no layer sets
 * falls back to a fixed default. FontStyle bits are ORed across all setting layers, and Indents
 * and SizeAdjs are summed, so those add up instead of overriding. GetSnapshot flattens the current
 * result into a plain Style.
 */
using System.Drawing;
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Grid.Drawing
{
	/// <summary>
	/// IStyle representing the merging of multiple IStyles (which could be cascading
	/// CascadedStyles)
	/// </summary>
	
	public sealed class CascadedStyle : IStyle
	{
		private string mName;
		/// <summary>
		/// The top of the stack is the highest-priority layer. Push adds a layer, but Pop never
		/// removes the last one left.
		/// </summary>
		private Stack<IStyle> mCascadedStyles = new Stack<IStyle>();
	

		//--------------------
		// CascadedStyle
		//--------------------
		public CascadedStyle(string name)
		{
			mName = name;
		}


		//--------------------
		// Push
		//--------------------
		public void Push(IStyle style)
		{
			mCascadedStyles.Push(style);
		}

		//--------------------
		// Pop
		//--------------------
		public IStyle Pop()
		{
			// With one layer or none, nothing is removed and null is returned, so the bottom layer
			// stays as the base.
			if (mCascadedStyles.Count > 1)
			{
				return mCascadedStyles.Pop();
			}
			return null;
		}

		//--------------------
		// GetSnapshot
		//--------------------
		public IStyle GetSnapshot(string name)
		{
			// Each Style setter also raises its flag, but the final Flags assignment replaces
			// those with the union of the layers' flags. Properties that no layer set are copied
			// as defaults yet stay unflagged. Indents and SizeAdjs are not copied.
			Style snapshot = new Style(name);
			snapshot.BackColor = this.BackColor;
			snapshot.ForeColor = this.ForeColor;
			snapshot.FontFamily = this.FontFamily;
			snapshot.FontSize = this.FontSize;
			snapshot.FontStyle = this.FontStyle;
			snapshot.MarginTop = this.MarginTop;
			snapshot.MarginBottom = this.MarginBottom;
			snapshot.MarginLeft = this.MarginLeft;
			snapshot.MarginRight = this.MarginRight;
			snapshot.TextAlignment = this.TextAlignment;
			snapshot.WordWrap = this.WordWrap;
			snapshot.Flags = this.Flags;
			return snapshot;
		}

		
		//--------------------
		// Name
		//--------------------
		public string Name
		{
			get
			{
				return mName;
			}
		}

		//--------------------
		// Flags
		//--------------------
		public StyleFlags Flags
		{
			get
			{
				// A flag is reported if any layer sets it; an empty stack yields StyleFlags.None.
				return mCascadedStyles.Aggregate(StyleFlags.None, (f, s) => f | s.Flags);
			}
		}
		
		//--------------------
		// BackColor
		//--------------------
		public Color BackColor
		{
			get
			{
				// Example: the base layer sets BackColor White and a pushed layer sets Yellow.
				// Enumeration starts at Yellow, so Yellow is returned. If no layer sets it, the
				// result is Color.Empty.
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.BackColor) == StyleFlags.BackColor)
					.Select(s => s.BackColor).DefaultIfEmpty(Color.Empty).First();
			}
		}

		//--------------------
		// ForeColor
		//--------------------
		public Color ForeColor
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.ForeColor) == StyleFlags.ForeColor)
					.Select(s => s.ForeColor).DefaultIfEmpty(Color.Empty).First();
			}
		}

		//--------------------
		// FontFamily
		//--------------------
		public string FontFamily
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.FontFamily) == StyleFlags.FontFamily)
					.Select(s => s.FontFamily).DefaultIfEmpty(string.Empty).First();
			}
		}

		//--------------------
		// FontSize
		//--------------------
		public float FontSize
		{
			get
			{
				// When no layer sets a size, the default is 1.0f rather than 0.
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.FontSize) == StyleFlags.FontSize)
					.Select(s => s.FontSize).DefaultIfEmpty(1.0f).First();
			}
		}

		//--------------------
		// FontStyle
		//--------------------
		public FontStyle FontStyle
		{
			get
			{
				// Bold from one layer and Italic from another combine into Bold | Italic; with no
				// setting layer the result is Regular.
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.FontStyle) == StyleFlags.FontStyle)
					.Select(s => s.FontStyle).Aggregate(System.Drawing.FontStyle.Regular, (f, sf) => f | sf);
			}
		}

		//--------------------
		// MarginTop
		//--------------------
		public int MarginTop
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.MarginTop) == StyleFlags.MarginTop)
					.Select(s => s.MarginTop).DefaultIfEmpty(0).First();
			}
		}

		//--------------------
		// MarginBottom
		//--------------------
		public int MarginBottom
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.MarginBottom) == StyleFlags.MarginBottom)
					.Select(s => s.MarginBottom).DefaultIfEmpty(0).First();
			}
		}

		//--------------------
		// MarginLeft
		//--------------------
		public int MarginLeft
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.MarginLeft) == StyleFlags.MarginLeft)
					.Select(s => s.MarginLeft).DefaultIfEmpty(0).First();
			}
		}

		//--------------------
		// MarginRight
		//--------------------
		public int MarginRight
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.MarginRight) == StyleFlags.MarginRight)
					.Select(s => s.MarginRight).DefaultIfEmpty(0).First();
			}
		}

		//--------------------
		// TextAlignment
		//--------------------
		public TextAlignment TextAlignment
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.TextAlignment) == StyleFlags.TextAlignment)
					.Select(s => s.TextAlignment).DefaultIfEmpty(TextAlignment.GeneralMiddle).First();
			}
		}

		//--------------------
		// WordWrap
		//--------------------
		public bool WordWrap
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.WordWrap) == StyleFlags.WordWrap)
					.Select(s => s.WordWrap).DefaultIfEmpty(false).First();
			}
		}

		//--------------------
		// Indents
		//--------------------
		public int Indents
		{
			get
			{
				// Indents from every setting layer are added together: layers with 1 and 2 give 3.
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.Indents) == StyleFlags.Indents)
					.Select(s => s.Indents).DefaultIfEmpty(0).Sum();
			}
		}

		//--------------------
		// SizeAdjs
		//--------------------
		public int SizeAdjs
		{
			get
			{
				return mCascadedStyles.Where(s => (s.Flags & StyleFlags.SizeAdjs) == StyleFlags.SizeAdjs)
					.Select(s => s.SizeAdjs).DefaultIfEmpty(0).Sum();
			}
		}
	}
}
