using System.Drawing;

namespace DALLEDEX.T4Grid.TextRendering
{
	public sealed class Anchor
	{
		public static readonly Anchor Empty;

		private readonly string mId;
		private readonly string mAnchorText;
		private readonly string mHRef;
		private readonly Rectangle mBoundingRect;

		static Anchor()
		{
			// The static Empty instance has all-empty strings and an empty rectangle, so its
			// IsEmpty is true.
			Empty = new Anchor(string.Empty, string.Empty, string.Empty, Rectangle.Empty);
		}

		internal Anchor(string id, string href, string text, Rectangle region)
		{
			mId = id;
			mHRef = href;
			mAnchorText = text;
			mBoundingRect = region;
		}

		/// <summary>
		/// Gets the ID of this anchor, if specified.
		/// </summary>
		public string ID
		{
			get { return mId; }
		}

		/// <summary>
		/// Gets this anchor's display text.
		/// </summary>
		public string AnchorText
		{
			get { return mAnchorText; }
		}

		/// <summary>
		/// Gets this anchor's HREF link value.
		/// </summary>
		public string HRef
		{
			get { return mHRef; }
		}

		/// <summary>
		/// Gets the bounding area for this Anchor, in Document space.
		/// </summary>
		public Rectangle BoundingRect
		{
			get { return mBoundingRect; }
		}

		/// <summary>
		/// Determines whether this instance is empty.
		/// </summary>
		/// <returns>
		/// true if the <see cref="Anchor.AnchorText"/>, <see cref="Anchor.HRef"/>, and <see cref="Anchor.ID"/> properties are all <see cref="string.Empty" /> and if the <see cref="Anchor.BoundingRect"/> property is <see cref="Rectangle.Empty" />; otherwise, false.
		/// </returns>
		public bool IsEmpty
		{
			get
			{
				// A null string counts as empty here, the same as string.Empty.
				return string.IsNullOrEmpty(mId) && string.IsNullOrEmpty(mAnchorText) &&
					string.IsNullOrEmpty(mHRef) && mBoundingRect.IsEmpty;
			}
		}

		public override string ToString()
		{
			// ToString rebuilds a markup form of the anchor. Attribute values are inserted as they
			// are, without escaping.
			if(IsEmpty)
				return "<a/>";

			var idV = "";
			if(!string.IsNullOrEmpty(mId))
				idV = string.Format(" id=\"{0}\"", mId);

			if(!string.IsNullOrEmpty(mHRef))
				idV += string.Format(" href=\"{0}\"", mHRef);

			return string.Format("<a{0}>{1}</a>",
				idV, mAnchorText);
		}
	}
}
