/*
 * Color helpers: clamped opacity, fixed-step darkening and lightening, and reading or replacing
 * brightness and saturation by a round trip through ColorRGB's HSL conversion.
 */
namespace DALLEDEX.T4Grid.Types.Extensions
{
	using System;
	using System.Drawing;
	using DALLEDEX.T4Grid.Util;

	public static class ColorExtensions
	{
		public static Color SetOpacity(this Color c, float opacity)
		{
			// Opacity is clamped to 0..1 before scaling, so 0.5 gives alpha (int)127.5 = 127 and
			// 2.0 gives 255.
			opacity = Math.Min(1f, opacity);
			opacity = Math.Max(0f, opacity);

			return Color.FromArgb((int)(255f * opacity), c);
		}

		public static Color Darken(this Color c, int amount)
		{
			// Each channel drops by amount with a floor of 0, so R=10 with amount 20 becomes 0;
			// the three-channel FromArgb gives alpha 255.
			c = Color.FromArgb(Math.Max(0, Convert.ToInt32(c.R) - amount),
				Math.Max(0, Convert.ToInt32(c.G) - amount),
				Math.Max(0, Convert.ToInt32(c.B) - amount));

			return c;
		}

		public static Color Lighten(this Color c, int amount)
		{
			// Each channel rises by amount, capped at 255; the result is fully opaque.
			c = Color.FromArgb(
				Math.Min(255, c.R + amount),
				Math.Min(255, c.G + amount),
				Math.Min(255, c.B + amount));

			return c;
		}

		public static float GetBrightness(this Color c)
		{
			double h, s, b;
			ColorRGB.RGB2HSL(new ColorRGB(c), out h, out s, out b);
			return (float)b;
		}

		public static Color SetBrightness(this Color color, double brightness)
		{
			double h, s, b;
			ColorRGB.RGB2HSL(new ColorRGB(color), out h, out s, out b);
			// Hue and saturation are kept and only the lightness is replaced before converting
			// back to RGB.
			return (Color)ColorRGB.HSL2RGB(h, s, brightness);
		}

		public static float GetSaturation(this Color color)
		{
			double h, s, b;
			ColorRGB.RGB2HSL(new ColorRGB(color), out h, out s, out b);
			return (float)s;
		}

		public static Color SetSaturation(this Color color, double saturation)
		{
			double h, s, b;
			ColorRGB.RGB2HSL(new ColorRGB(color), out h, out s, out b);
			return (Color)ColorRGB.HSL2RGB(h, saturation, b);
		}
	}
}
