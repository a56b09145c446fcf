using System.Drawing;

namespace DALLEDEX.Plugin.Chart
{
   /// <summary>
   /// Provides interface to visual styles used for rendering.
   /// </summary>
    public interface IRenderStyles : IThemeStyles
    {
      /// <summary>
      /// Gets the foreground color to use for all plot elements except the price curve.
      /// </summary>
      Color PlotForegroundColor { get; }

      /// <summary>
      /// Gets the background color to use for plot elements, except the current price bubble.
      /// </summary>
      Color PlotBackgroundColor { get; }

      /// <summary>
      /// Gets the font to use for text on the plot for price labels and certain text.
      /// </summary>
      Font Font { get; }
    }
}
