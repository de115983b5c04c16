// The colour value of the SpreadsheetGear API (fonts, fills, borders, tabs).
using System;

namespace SpreadsheetGear
{
	/// <summary>
	/// Stores one packed 32-bit ARGB value with alpha in the top byte. Equality, hashing and
	/// ToString all use that int, so two colours are equal exactly when all four channels match.
	/// </summary>
	public struct Color : IEquatable<Color>
	{
		private readonly int argb;

		private Color(int argb)
		{
			this.argb = argb;
		}

		/// <summary>
		/// Each channel is a shift followed by a byte cast, which keeps the low 8 bits. For
		/// example, argb 0xFF102030 gives A 0xFF, R 0x10, G 0x20 and B 0x30.
		/// </summary>
		public byte A { get { return (byte)(argb >> 24); } }
		public byte R { get { return (byte)(argb >> 16); } }
		public byte G { get { return (byte)(argb >> 8); } }
		public byte B { get { return (byte)argb; } }

		public static Color FromArgb(int argb)
		{
			return new Color(argb);
		}

		public static Color FromArgb(int red, int green, int blue)
		{
			// A three-channel colour is fully opaque, with alpha 255.
			return FromArgb(255, red, green, blue);
		}

		public static Color FromArgb(int alpha, int red, int green, int blue)
		{
			// Each argument is masked to its low byte, so out-of-range values wrap instead of
			// throwing: red 256 becomes 0 and red -1 becomes 255.
			return new Color(((alpha & 0xFF) << 24) | ((red & 0xFF) << 16) | ((green & 0xFF) << 8) | (blue & 0xFF));
		}

		public int ToArgb()
		{
			return argb;
		}

		public bool Equals(Color other)
		{
			return argb == other.argb;
		}

		public override bool Equals(object obj)
		{
			// Only a boxed SpreadsheetGear.Color can be equal; a boxed System.Drawing.Color or
			// Drawing.Color compares unequal.
			return obj is Color && Equals((Color)obj);
		}

		public override int GetHashCode()
		{
			return argb;
		}

		public static bool operator ==(Color a, Color b)
		{
			return a.argb == b.argb;
		}

		public static bool operator !=(Color a, Color b)
		{
			return a.argb != b.argb;
		}

		public static implicit operator Color(System.Drawing.Color color)
		{
			// Only the ARGB value is kept, so a colour's name is lost, and
			// System.Drawing.Color.Empty becomes 0, which is transparent black.
			return new Color(color.ToArgb());
		}

		public static implicit operator System.Drawing.Color(Color color)
		{
			return System.Drawing.Color.FromArgb(color.argb);
		}

		public override string ToString()
		{
			// Prints eight upper-case hex digits with alpha first, so opaque red prints #FFFF0000.
			return "#" + argb.ToString("X8");
		}
	}
}

namespace SpreadsheetGear
{
	/// <summary>Named colours.</summary>
	public static class Colors
	{
		/// <summary>
		/// Each named colour comes from System.Drawing through the implicit conversion above, which
		/// keeps only its ARGB value.
		/// </summary>
		public static Color Black { get { return System.Drawing.Color.Black; } }
		public static Color White { get { return System.Drawing.Color.White; } }
		public static Color Red { get { return System.Drawing.Color.Red; } }
		public static Color Green { get { return System.Drawing.Color.Green; } }
		public static Color LawnGreen { get { return System.Drawing.Color.LawnGreen; } }
		public static Color Orange { get { return System.Drawing.Color.Orange; } }
		public static Color Yellow { get { return System.Drawing.Color.Yellow; } }
		public static Color LightGray { get { return System.Drawing.Color.LightGray; } }
		public static Color Transparent { get { return System.Drawing.Color.Transparent; } }
	}
}

namespace SpreadsheetGear.Drawing
{
	/// <summary>The System.Drawing-like colour of the API; converts to and from SpreadsheetGear.Color.</summary>
	public struct Color
	{
		private readonly SpreadsheetGear.Color color;
		/// <summary>
		/// This is false only in the default value, which lets the type tell "no colour" apart from
		/// transparent black, whose ARGB is also 0.
		/// </summary>
		private readonly bool known;

		private Color(SpreadsheetGear.Color color)
		{
			this.color = color;
			known = true;
		}

		/// <summary>True for the default value, which names no colour.</summary>
		public bool IsEmpty { get { return !known; } }

		public byte A { get { return color.A; } }
		public byte R { get { return color.R; } }
		public byte G { get { return color.G; } }
		public byte B { get { return color.B; } }

		public static Color FromArgb(int red, int green, int blue)
		{
			return new Color(SpreadsheetGear.Color.FromArgb(red, green, blue));
		}

		public static Color FromArgb(int alpha, int red, int green, int blue)
		{
			return new Color(SpreadsheetGear.Color.FromArgb(alpha, red, green, blue));
		}

		public int ToArgb()
		{
			return color.ToArgb();
		}

		public static implicit operator SpreadsheetGear.Color(Color color)
		{
			// An empty value converts to ARGB 0, transparent black, because its inner colour is
			// the default.
			return color.color;
		}

		public static implicit operator Color(SpreadsheetGear.Color color)
		{
			return new Color(color);
		}

		public static implicit operator Color(System.Drawing.Color color)
		{
			// An empty System.Drawing colour maps to the empty default; any other goes through
			// SpreadsheetGear.Color and is marked known.
			return color.IsEmpty ? new Color() : new Color(color);
		}

		public static implicit operator System.Drawing.Color(Color color)
		{
			// Emptiness survives the round trip: an empty value becomes
			// System.Drawing.Color.Empty, not transparent black.
			return color.known ? (System.Drawing.Color)color.color : System.Drawing.Color.Empty;
		}
	}
}
