using System.Collections.Generic;
using System.Drawing;

namespace DALLEDEX.Plugin.Chart
{
  public class Summary
  {
    /// <summary>
    /// Shared instance with empty text and Color.Empty; it is a single object, so compare by
    /// reference with care.
    /// </summary>
    public static readonly Summary Empty = new Summary(string.Empty);

    /// <summary>
    /// The default Summary, an empty summary list.
    /// </summary>
    public static IEnumerable<Summary> None { get; } = new List<Summary>().AsReadOnly();

    /// <summary>
    /// Summary text for formatting the statistic. Can contain $(COLOR) tags for formatting.
    /// </summary>
    public string SummaryText { get; }

    /// <summary>
    /// Summary text color. If SummaryText does not contain a $(COLOR) tag, summary will be rendered using this color.
    /// </summary>
    public Color TextColor { get; } = Color.Empty;
    public Summary(string text)
    {
      SummaryText = text;
    }
    /// <summary>
    /// A colour given here is used only when the text holds no $(COLOR) tag.
    /// </summary>
    public Summary(string text, Color color)
    {
      SummaryText = text;
      TextColor = color;
    }
  }
}
