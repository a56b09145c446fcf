/*
 * Holds one name/value pair from a markup tag together with the tag that owns it, and renders it
 * back as name="value" text.
 */
namespace DALLEDEX.T4Grid.TextRendering
{
	internal sealed class Attribute
	{
		public static Attribute Empty;

		public readonly MarkupTag Tag;
		public readonly string Name;
		public readonly string Value;

		static Attribute()
		{
			Empty = new Attribute(null, string.Empty, string.Empty);
		}

		public Attribute(MarkupTag owner, string name, string value)
		{
			Tag = owner;
			Name = name;
			Value = value;
		}

		public bool IsEmpty
		{
			// Emptiness depends only on the owning tag, so an attribute with a null tag counts as
			// empty whatever its name or value.
			get { return Tag == null; }
		}

		public override string ToString()
		{
			return string.Format("{0}=\"{1}\"", Name, Value);
		}
	}
}
