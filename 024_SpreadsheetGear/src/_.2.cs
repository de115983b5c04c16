/// <summary>
/// Holds a differential format made of optional font, fill, border and number-format parts and
/// converts it to and from an XML element form and a packed binary record form. XML loading sends
/// each child element through ElementLoader to the matching part's reader, and NumberFormatLoader
/// resolves the number format from a code or an id; XML writing emits only parts that carry
/// content. Binary reading decodes a flag word plus fixed font, border and fill blocks, then an
/// optional property list. Binary writing builds the flag word by clearing bits for specified
/// properties and fills an extension object alongside. DifferentialFormatCollection loads the
/// "dxfs" list and registers the instance returned for each loaded format.
/// </summary>
internal class 酼 : 릍<酼, 酼.DifferentialFormatCollection>, ꔁ<酼> {
	/// <summary>
	/// Starting flag word for binary writing; the writer compares its result against this same
	/// value and writes 0 when no block or property changed it.
	/// </summary>
	private const uint DefaultFlags = 2151677951u;

	private const uint OptionFlagsMask = 3720191u;

	private const uint FontBlockFlag = 67108864u;

	private const uint BorderBlockFlag = 268435456u;

	/// <summary>
	/// In the flag word a set side bit means the side is not specified: the reader applies a side
	/// only when its bit is clear, and the writer clears the bit for each specified side.
	/// </summary>
	private const uint LeftBorderFlag = 1024u;

	private const uint RightBorderFlag = 2048u;

	private const uint TopBorderFlag = 4096u;

	private const uint BottomBorderFlag = 8192u;

	private const uint FillBlockFlag = 536870912u;

	/// <summary>
	/// Same inverted sense as the border bits: the reader applies a pattern or color only when its
	/// bit is clear, and the writer clears the bit when that property is specified.
	/// </summary>
	private const uint PatternFlag = 65536u;

	private const uint PatternBackColorFlag = 131072u;

	private const uint PatternForeColorFlag = 262144u;

	private 竢 borders;

	private 骻 fill;

	private 鯂 font;

	private 鳉 numberFormat;

	public override int GetHashCode()
	{
		// A part that is null or reports zero content adds a fixed constant (7, 13, 17, 19)
		// instead of its own hash, so an empty fill hashes the same as no fill.
		return aeh.訧((this.fill != null && this.fill.鑭() != 0) ? this.fill.GetHashCode() : 7, (this.font != null && this.font.鮞() != 0u) ? this.font.GetHashCode() : 13, (this.borders != null && this.borders.遑() != 0) ? this.borders.GetHashCode() : 17, (this.numberFormat != null) ? this.numberFormat.GetHashCode() : 19);
	}

	/// <summary>
	/// Drops all four parts before the base class clears its own state.
	/// </summary>
	internal override void ClearFields()
	{
		this.borders = null;
		this.fill = null;
		this.font = null;
		this.numberFormat = null;
		base.ClearFields();
	}

	internal 酼(酼.DifferentialFormatCollection collection)
		: base(collection)
	{
	}

	/// <summary>
	/// True when any part carries content; a font or fill object that exists but reports a zero
	/// count does not count, while any non-null number format does.
	/// </summary>
	internal bool 鍦()
	{
		if ((this.font == null || this.font.鮞() == 0u) && (this.fill == null || this.fill.鑭() == 0))
		{
			return (this.borders != null && this.borders.遑() != 0) || this.numberFormat != null;
		}
		return true;
	}

	/// <summary>
	/// Each child element of the dxf element is handed to ElementLoader.Load; base.訧() runs only
	/// after all parts have been read.
	/// </summary>
	internal void 謮(ElementReader reader)
	{
		酼.ElementLoader loader = new 酼.ElementLoader();
		loader.reader = reader;
		loader.owner = this;
		loader.reader.訧(팘.송, new 䅚(loader.Load));
		base.訧();
	}

	/// <summary>
	/// formatId starts at -1 so an absent numFmtId attribute can be told apart; when formatCode is
	/// present it takes priority over the id.
	/// </summary>
	internal void 訧(ElementReader reader)
	{
		酼.NumberFormatLoader loader = new 酼.NumberFormatLoader();
		loader.reader = reader;
		loader.formatCode = null;
		loader.formatId = -1;
		loader.reader.谵(new 䅚(loader.ReadAttribute));
		if (loader.formatCode != null)
		{
			NameBuilderContext context = base.遑();
			context.ghn.贼(loader.formatCode);
			// When 鲥() reports 0 for the parsed code, the builder is adjusted through 轊 before
			// being used for the lookup.
			if (context.ghn.鲥() == 0)
			{
				context.ꃁ().轊(ref context.ghn);
			}
			this.numberFormat = base.酘().뭷().訧(context.ghn, true);
		}
		else if (loader.formatId != -1)
		{
			this.numberFormat = base.酘().뭷().蹃(loader.formatId);
		}
	}

	/// <summary>
	/// Children are written in the order font, number format, fill, border; parts that are null or
	/// empty are skipped, and writer.訧() closes the element.
	/// </summary>
	internal void 訧(ElementWriter writer, string prefix)
	{
		writer.贼(prefix, "dxf");
		if (this.font != null && this.font.鮞() != 0u)
		{
			this.font.訧(writer, false, this.font.酘());
		}
		if (this.numberFormat != null)
		{
			this.numberFormat.訧(writer);
		}
		if (this.fill != null && this.fill.鑭() != 0)
		{
			this.fill.訧(writer, this.fill.轊(), true);
		}
		if (this.borders != null && this.borders.遑() != 0)
		{
			this.borders.訧(writer);
		}
		writer.訧();
	}

	/// <summary>
	/// Reads the flag word, skips two bytes, then reads each block whose flag bit is set; the block
	/// order font, border, fill must match the writer.
	/// </summary>
	internal void 贼(疿 stream)
	{
		uint flags = ((璸)stream).轊();
		stream.鍦(2);
		if ((flags & 0x4000000u) != 0)
		{
			stream.鍦(64);
			((璸)stream).鉟();
			int fontStyle = ((璸)stream).鉟();
			// Style bits: 2 is italic and 0x80 strikethrough; a weight of 700 or more counts as
			// bold.
			bool italic = (fontStyle & 2) != 0;
			bool strikethrough = (fontStyle & 0x80) != 0;
			bool bold = ((璸)stream).鍦() >= 700;
			((璸)stream).遑();
			SpreadsheetGear.UnderlineStyle underline = (SpreadsheetGear.UnderlineStyle)(((璸)stream).鉟() & 3);
			int colorIndex = ((璸)stream).鉟();
			stream.鍦(4);
			int unchangedFlags = ((璸)stream).鉟();
			// These bits are inverted: a clear bit means the property is specified. Bit 2 governs
			// bold and italic together, so both are marked as set at once.
			bool styleSpecified = (unchangedFlags & 2) == 0;
			bool strikethroughSpecified = (unchangedFlags & 0x80) == 0;
			stream.鍦(4);
			bool underlineSpecified = ((璸)stream).鉟() == 0;
			stream.鍦(16);
			((璸)stream).遑();
			鯂 fontFormat = this.酘();
			if (styleSpecified)
			{
				fontFormat.ꇈ(bold);
				fontFormat.ꃁ(italic);
				fontFormat.酘(true);
				fontFormat.遑(true);
			}
			if (strikethroughSpecified)
			{
				fontFormat.鶬(strikethrough);
				fontFormat.谵(true);
			}
			if (underlineSpecified)
			{
				fontFormat.謮(underline);
				fontFormat.謮(true);
			}
			// -1 means no color; indexes outside 8..63 become 64, so 5 is read as 64 while 20 is
			// kept.
			if (colorIndex != -1)
			{
				if (colorIndex < 8 || colorIndex > 63)
				{
					colorIndex = 64;
				}
				fontFormat.訧(豙.谵(colorIndex));
				fontFormat.轊(true);
			}
		}
		// Line styles hold four bits per side at shifts 0, 4, 8, 12; colors hold seven bits per
		// side at shifts 0, 7, 16, 23.
		if ((flags & 0x10000000u) != 0)
		{
			int lineStyles = ((璸)stream).遑();
			int colors = ((璸)stream).鉟();
			stream.鍦(2);
			竢 borderFormat = this.轊();
			if ((flags & 0x400u) == 0)
			{
				borderFormat.訧(0, CreateBorderSide(colors, 0, lineStyles, 0));
				borderFormat.谵(true);
			}
			if ((flags & 0x800u) == 0)
			{
				borderFormat.訧(1, CreateBorderSide(colors, 7, lineStyles, 4));
				borderFormat.訧(true);
			}
			if ((flags & 0x1000u) == 0)
			{
				borderFormat.訧(2, CreateBorderSide(colors, 16, lineStyles, 8));
				borderFormat.贼(true);
			}
			if ((flags & 0x2000u) == 0)
			{
				borderFormat.訧(3, CreateBorderSide(colors, 23, lineStyles, 12));
				borderFormat.謮(true);
			}
		}
		if ((flags & 0x20000000u) == 0)
		{
			// Without a fill block no fill part is created, because 遑() is never reached.
			return;
		}
		int patternBits = ((璸)stream).遑();
		int colorBits = ((璸)stream).鍦();
		骻 fillFormat = this.遑();
		if ((flags & 0x10000u) == 0)
		{
			// The pattern sits in bits 10..15, so patternBits 0x0400 gives pattern 1.
			fillFormat.贼((SpreadsheetGear.Pattern)(patternBits >> 10 & 0x3F));
			fillFormat.谵(true);
		}
		if ((flags & 0x40000u) == 0)
		{
			// Fore color is bits 7..13 and back color bits 0..6; for colorBits 0x0A08 fore is 20
			// and back is 8. Values above 63 become 65 for fore and 64 for back.
			int foreColor = (colorBits & 0x3F80) >> 7;
			if (foreColor > 63)
			{
				foreColor = 65;
			}
			fillFormat.贼(豙.谵(foreColor));
			fillFormat.謮(true);
		}
		if ((flags & 0x20000u) == 0)
		{
			int backColor = colorBits & 0x7F;
			if (backColor > 63)
			{
				backColor = 64;
			}
			fillFormat.谵(豙.谵(backColor));
			fillFormat.訧(true);
		}
	}

	/// <summary>
	/// Extracts one side's 7-bit color and 4-bit style; colors outside 8..63 become 64. For
	/// colorBits 0xA80 with shift 7 the color is 21 and is kept.
	/// </summary>
	private static 秛 CreateBorderSide(int colorBits, int colorShift, int styleBits, int styleShift)
	{
		int colorIndex = colorBits >> colorShift & 0x7F;
		if (colorIndex < 8 || colorIndex >= 64)
		{
			colorIndex = 64;
		}
		return new 秛((磔)(styleBits >> styleShift & 0xF), 豙.谵(colorIndex));
	}

	/// <summary>
	/// The extension is created fresh on every call and each present part adds its own properties
	/// to it, so callers must write it after the fixed record, as 訧(疿) does.
	/// </summary>
	internal void 訧(疿 stream, ref SharedFormula.aiw.aix extension)
	{
		溎 workbook = stream.麳();
		uint flags = 2151677951u;
		鯂 fontFormat = this.謮();
		bool hasFont = fontFormat != null && fontFormat.鮞() != 0u;
		extension = new SharedFormula.aiw.aix(null, 0);
		if (hasFont)
		{
			flags |= 0x4000000u;
			fontFormat.訧(extension);
		}
		骻 fillFormat = this.贼();
		bool hasFill = fillFormat != null && fillFormat.鑭() != 0;
		bool isGradient = false;
		if (hasFill)
		{
			flags |= 0x20000000u;
			bool patternSpecified;
			bool foreColorSpecified;
			bool backColorSpecified;
			SpreadsheetGear.Pattern pattern = fillFormat.鞂();
			// The unsigned comparison is true only for pattern values 19 and 20; for these all
			// three fill properties count as specified and isGradient is set.
			if ((uint)(pattern - 19) <= 1u)
			{
				backColorSpecified = (foreColorSpecified = (patternSpecified = (isGradient = true)));
			}
			else
			{
				patternSpecified = fillFormat.蹃();
				foreColorSpecified = fillFormat.贼();
				backColorSpecified = fillFormat.謮();
			}
			if (patternSpecified)
			{
				flags &= 0xFFFEFFFFu;
			}
			if (foreColorSpecified)
			{
				flags &= 0xFFFBFFFFu;
			}
			if (backColorSpecified)
			{
				flags &= 0xFFFDFFFFu;
			}
			fillFormat.訧(extension);
		}
		竢 borderFormat = this.蹃();
		bool hasBorders = borderFormat != null && borderFormat.遑() != 0;
		if (hasBorders)
		{
			flags |= 0x10000000u;
			if (borderFormat.蹃())
			{
				flags &= 4294966271u;
			}
			if (borderFormat.謮())
			{
				flags &= 4294965247u;
			}
			if (borderFormat.轊())
			{
				flags &= 4294963199u;
			}
			if (borderFormat.贼())
			{
				flags &= 4294959103u;
			}
			borderFormat.訧(extension);
		}
		// A flag word still at its starting value means nothing was specified, so 0 is written.
		if (flags == 2151677951u)
		{
			flags = 0u;
		}
		((璸)stream).訧(flags);
		((璸)stream).谵(2);
		if (hasFont)
		{
			((璸)stream).谵(64);
			// Unspecified font values are written as sentinels: -1 for the first two fields and
			// weight, 255 when 鍦() is false; weight is 700 for bold and 400 otherwise.
			stream.轊(fontFormat.陻() ? fontFormat.띛() : (-1));
			int fontStyle = 0;
			if (fontFormat.뙔())
			{
				fontStyle = 2;
			}
			if (fontFormat.뀪())
			{
				fontStyle |= 0x80;
			}
			stream.轊(fontStyle);
			stream.遑(fontFormat.骗() ? (fontFormat.며() ? 700 : 400) : (-1));
			((璸)stream).贼(65535);
			stream.轊(fontFormat.鍦() ? ((int)fontFormat.갎()) : 255);
			int colorIndex = -1;
			if (fontFormat.鞂())
			{
				colorIndex = fontFormat.댿().訧(workbook, true);
				// A resolved color outside 8..63 is written as 32767 instead of the index.
				if (colorIndex < 8 || colorIndex > 63)
				{
					colorIndex = 32767;
				}
			}
			stream.轊(colorIndex);
			((璸)stream).谵(4);
			// Starts with every bit set and clears bits for specified properties, mirroring the
			// reader: 馐 clears the low two bits, 鍦 clears 0x4 and 鑭 clears 0x80. The four values
			// that follow use 0 for a set property and 1 otherwise.
			uint unchangedFlags = uint.MaxValue;
			if (fontFormat.馐())
			{
				unchangedFlags &= 0xFFFFFFFCu;
			}
			if (fontFormat.鍦())
			{
				unchangedFlags &= 0xFFFFFFFBu;
			}
			if (fontFormat.鑭())
			{
				unchangedFlags &= 0xFFFFFF7Fu;
			}
			((璸)stream).訧(unchangedFlags);
			stream.轊(1);
			stream.轊(fontFormat.鍦() ? 0 : 1);
			stream.轊(fontFormat.馐() ? 0 : 1);
			stream.轊(1);
			((璸)stream).谵(8);
			stream.遑(1);
		}
		if (hasBorders)
		{
			// Packs each specified side with the same shifts that CreateBorderSide reads: styles
			// at 0, 4, 8, 12 and colors at 0, 7, 16, 23. A left side with style 1 and color 10
			// gives styleBits 1 and colorBits 10.
			int styleBits = 0;
			int colorBits = 0;
			this.WriteBorderSide(borderFormat, ref styleBits, 0, ref colorBits, 0, 0, borderFormat.蹃());
			this.WriteBorderSide(borderFormat, ref styleBits, 4, ref colorBits, 7, 1, borderFormat.謮());
			this.WriteBorderSide(borderFormat, ref styleBits, 8, ref colorBits, 16, 2, borderFormat.轊());
			this.WriteBorderSide(borderFormat, ref styleBits, 12, ref colorBits, 23, 3, borderFormat.贼());
			((璸)stream).贼(styleBits);
			stream.轊(colorBits);
			((璸)stream).谵(2);
		}
		if (hasFill)
		{
			SpreadsheetGear.Pattern writtenPattern = fillFormat.鞂();
			// Defaults 65 and 64 are kept when a color is not specified or 켠.轊 rejects the
			// resolved index; patterns 19 and 20 are written as Solid with the fore color taken
			// from 颉().
			int foreColor = 65;
			int backColor = 64;
			if (isGradient)
			{
				writtenPattern = SpreadsheetGear.Pattern.Solid;
				foreColor = fillFormat.颉().訧();
			}
			else
			{
				if (fillFormat.贼())
				{
					int color = fillFormat.陻().訧(workbook, false);
					if (켠.轊(color))
					{
						foreColor = color;
					}
				}
				if (fillFormat.謮())
				{
					int color = fillFormat.镴().訧(workbook, true);
					if (켠.轊(color))
					{
						backColor = color;
					}
				}
			}
			((璸)stream).贼(fillFormat.蹃() ? (((int)writtenPattern) << 10) : 0);
			((璸)stream).贼(backColor | (foreColor << 7));
		}
	}

	/// <summary>
	/// ORs a side's style and color into the accumulators only when that side is specified; the
	/// color is resolved against the border part's own 酘() object.
	/// </summary>
	private void WriteBorderSide(竢 borderFormat, ref int styleBits, int styleShift, ref int colorBits, int colorShift, int sideIndex, bool specified)
	{
		if (specified)
		{
			秛 side = borderFormat.訧(sideIndex);
			styleBits |= (int)side.鉟() << styleShift;
			int color = side.酘().訧(((릍<竢, 竢.abh>)borderFormat).酘(), true);
			colorBits |= color << colorShift;
		}
	}

	/// <summary>
	/// Reads the fixed record, then the property list only when ꗤ() reports bytes remaining;
	/// base.訧() runs after both.
	/// </summary>
	internal void 谵(疿 stream)
	{
		this.贼(stream);
		if (stream.ꗤ() > 0)
		{
			this.謮(stream);
		}
		base.訧();
	}

	/// <summary>
	/// Three leading values are read and discarded before the property count.
	/// </summary>
	internal void 謮(疿 stream)
	{
		((璸)stream).遑();
		((璸)stream).遑();
		((璸)stream).遑();
		int count = ((璸)stream).遑();
		this.訧(stream, count);
	}

	/// <summary>
	/// Creates a working font on first use, seeded from the current field through the collection's
	/// 蹃, and reuses it on later calls within one list read.
	/// </summary>
	internal 鯂 訧(ref 鯂 fontFormat)
	{
		if (fontFormat == null)
		{
			fontFormat = base.酘().뱾().蹃(this.font);
		}
		return fontFormat;
	}

	internal 骻 訧(ref 骻 fillFormat)
	{
		if (fillFormat == null)
		{
			fillFormat = base.酘().dks().蹃(this.fill);
		}
		return fillFormat;
	}

	/// <summary>
	/// Reads one side from the stream into the border part and stores it back under the same index.
	/// Unlike font and fill, this takes the part from 轊(), which assigns this.borders directly.
	/// </summary>
	internal void 訧(疿 stream, ref 竢 borderFormat, SpreadsheetGear.BordersIndex index)
	{
		if (borderFormat == null)
		{
			borderFormat = this.轊();
		}
		秛 side = borderFormat.訧(index);
		side.謮(stream.蹃());
		borderFormat.訧(index, side);
	}

	/// <summary>
	/// Each property record is a type byte followed by one discarded value, then type-specific
	/// data. Font and fill edits go to working copies that replace the fields only after the loop
	/// ends, so a read that throws midway leaves them unchanged.
	/// </summary>
	internal void 訧(疿 stream, int count)
	{
		鯂 fontFormat = null;
		骻 fillFormat = null;
		竢 borderFormat = null;
		for (int i = 0; i < count; i++)
		{
			SharedFormula.aiv propertyType = (SharedFormula.aiv)(byte)((璸)stream).遑();
			((璸)stream).遑();
			switch (propertyType)
			{
			case SharedFormula.aiv.訧:
				fillFormat = this.訧(ref fillFormat);
				fillFormat.贼(stream.轊());
				fillFormat.謮(true);
				break;
			case SharedFormula.aiv.謮:
				fillFormat = this.訧(ref fillFormat);
				fillFormat.谵(stream.轊());
				fillFormat.訧(true);
				break;
			case SharedFormula.aiv.谵:
				fillFormat = this.訧(ref fillFormat);
				fillFormat.谵(stream.蹃());
				fillFormat.訧(true);
				break;
			case SharedFormula.aiv.贼:
				fillFormat = this.訧(ref fillFormat);
				fillFormat.贼(stream.蹃());
				fillFormat.謮(true);
				break;
			case SharedFormula.aiv.鑭:
				fontFormat = this.訧(ref fontFormat);
				fontFormat.訧(stream.蹃());
				fontFormat.轊(true);
				break;
			case SharedFormula.aiv.镴:
				fontFormat = this.訧(ref fontFormat);
				fontFormat.謮((SpreadsheetGear.Themes.ThemeFont)(int)((璸)stream).鞂());
				fontFormat.轊(true);
				break;
			case SharedFormula.aiv.轊:
				this.訧(stream, ref borderFormat, SpreadsheetGear.BordersIndex.EdgeTop);
				borderFormat.贼(true);
				break;
			case SharedFormula.aiv.遑:
				this.訧(stream, ref borderFormat, SpreadsheetGear.BordersIndex.EdgeBottom);
				borderFormat.謮(true);
				break;
			case SharedFormula.aiv.酘:
				this.訧(stream, ref borderFormat, SpreadsheetGear.BordersIndex.EdgeLeft);
				borderFormat.谵(true);
				break;
			case SharedFormula.aiv.鉟:
				this.訧(stream, ref borderFormat, SpreadsheetGear.BordersIndex.EdgeRight);
				borderFormat.訧(true);
				break;
			case SharedFormula.aiv.鍦:
				// The diagonal record applies to DiagonalDown when 鞂() is true, otherwise to
				// DiagonalUp when 陻() is true.
				if (borderFormat == null)
				{
					borderFormat = base.酘().갎().蹃(this.borders);
				}
				if (borderFormat.鞂())
				{
					this.訧(stream, ref borderFormat, SpreadsheetGear.BordersIndex.DiagonalDown);
				}
				else if (borderFormat.陻())
				{
					this.訧(stream, ref borderFormat, SpreadsheetGear.BordersIndex.DiagonalUp);
				}
				break;
			default:
				// Any other property type is read as fill data through 颉() after calling 酘() on
				// the fill.
				fillFormat = this.訧(ref fillFormat);
				fillFormat.酘();
				fillFormat.颉().謮(stream);
				break;
			}
		}
		if (fontFormat != null)
		{
			this.font = fontFormat;
		}
		if (fillFormat != null)
		{
			this.fill = fillFormat;
		}
		if (borderFormat != null)
		{
			this.borders = borderFormat;
		}
	}

	/// <summary>
	/// Writes the fixed record first, then the extension that the same call filled.
	/// </summary>
	internal void 訧(疿 stream)
	{
		SharedFormula.aiw.aix extension = null;
		this.訧(stream, ref extension);
		extension.訧(stream);
	}

	internal void 鉟()
	{
		base.訧();
	}

	/// <summary>
	/// Parts are created on demand from objects reached through base.鉟().鉟(); the 0x80000000 and
	/// 1024 seeds go to the part constructors unchanged.
	/// </summary>
	internal 鯂 酘()
	{
		if (this.font == null)
		{
			this.font = new 鯂(base.鉟().鉟().뱾(), (鯂.adq)0x80000000u);
		}
		return this.font;
	}

	internal 骻 遑()
	{
		if (this.fill == null)
		{
			this.fill = new 骻(base.鉟().鉟().dks(), 骻.adg.蹃);
		}
		return this.fill;
	}

	internal 竢 轊()
	{
		if (this.borders == null)
		{
			this.borders = new 竢(base.鉟().鉟().갎(), (竢.abj)1024);
		}
		return this.borders;
	}

	/// <summary>
	/// Presence is checked first through each part type's static 訧, then content only when both
	/// sides have the part; number formats must be the same instance.
	/// </summary>
	public bool 茚(酼 other)
	{
		if (!骻.訧(this.fill, other.fill) || !鯂.訧(this.font, other.font) || !竢.訧(this.borders, other.borders))
		{
			return false;
		}
		if (this.borders != null && other.borders != null && !this.borders.謮(other.borders))
		{
			return false;
		}
		if (this.fill != null && other.fill != null && !this.fill.訧(other.fill))
		{
			return false;
		}
		if (this.font != null && other.font != null && !this.font.謮(other.font))
		{
			return false;
		}
		return object.ReferenceEquals(this.numberFormat, other.numberFormat);
	}

	internal override 酼 AsDxf()
	{
		return this;
	}

	/// <summary>
	/// Copies only parts present in the source, so parts the source lacks stay as they were. The
	/// number format is reused when both formats report the same 酘() object; otherwise it is passed
	/// through that object's 뭷().訧 first.
	/// </summary>
	internal override void CopyFrom(酼 source)
	{
		if (source.borders != null)
		{
			this.轊().CopyFrom(source.borders);
		}
		if (source.fill != null)
		{
			this.遑().CopyFrom(source.fill);
		}
		if (source.font != null)
		{
			this.酘().CopyFrom(source.font);
		}
		if (source.numberFormat != null)
		{
			this.numberFormat = (object.ReferenceEquals(base.酘(), ((릍<酼, 酼.DifferentialFormatCollection>)source).酘()) ? source.numberFormat : base.酘().뭷().訧(source.numberFormat));
		}
		base.訧();
	}

	internal 竢 蹃()
	{
		return this.borders;
	}

	internal 骻 贼()
	{
		return this.fill;
	}

	internal 鯂 謮()
	{
		return this.font;
	}

	internal 鳉 訧()
	{
		return this.numberFormat;
	}

	internal void 訧(鳉 value)
	{
		this.numberFormat = value;
	}

	internal class DifferentialFormatCollection : 릍<酼, 酼.DifferentialFormatCollection>.EqualityResolver {
		internal DifferentialFormatCollection(溎 workbook)
			: base(workbook, 0)
		{
		}

		internal void 訧(ElementReader reader)
		{
			酼.DifferentialFormatCollection.CollectionLoader loader = new 酼.DifferentialFormatCollection.CollectionLoader();
			loader.reader = reader;
			loader.collection = this;
			loader.reader.谵(new 䅚(loader.ReadAttribute));
			loader.reader.訧(new 䅚(loader.ReadElement));
		}

		/// <summary>
		/// Writes nothing for an empty list; otherwise emits "dxfs" with a count attribute and one
		/// unprefixed dxf element per format.
		/// </summary>
		internal void 訧(ElementWriter writer, System.Collections.Generic.List<酼> formats)
		{
			int count = formats.Count;
			if (count != 0)
			{
				writer.訧("dxfs");
				writer.谵("count", count);
				for (int i = 0; i < count; i++)
				{
					formats[i].訧(writer, (string)null);
				}
				writer.訧();
			}
		}

		internal override 酼 CreateItem()
		{
			return new 酼(this);
		}

		private sealed class CollectionLoader {
			public ElementReader reader;

			public 酼.DifferentialFormatCollection collection;

			/// <summary>
			/// The count attribute is passed to CheckGrowSize; any other attribute is read through
			/// ReadPreserveSpace.
			/// </summary>
			internal void ReadAttribute()
			{
				if (this.reader.땍() == "count")
				{
					this.collection.CheckGrowSize(((龺)this.reader).陻());
				}
				else
				{
					((龺)this.reader).ReadPreserveSpace();
				}
			}

			/// <summary>
			/// A new item from 谵() is loaded, passed through 谵(format), and the returned instance,
			/// not necessarily the loaded one, is added to the reader's list.
			/// </summary>
			internal void ReadElement()
			{
				if (this.reader.둆() == "dxf")
				{
					酼 format = this.collection.谵();
					format.謮(this.reader);
					format = this.collection.谵(format);
					this.reader.ꇈ().ꟲ.镴.謮(format);
				}
				else
				{
					((龺)this.reader).麳();
				}
			}
		}
	}

	private sealed class ElementLoader {
		public ElementReader reader;

		public 酼 owner;

		internal void Load()
		{
			// alignment, protection and extLst are skipped; unrecognized elements are handled by
			// 麳().
			switch (this.reader.둆())
			{
			case "font":
				this.owner.酘().訧(this.reader, false);
				break;
			case "numFmt":
				this.owner.訧(this.reader);
				break;
			case "fill":
				this.owner.遑().訧(this.reader, true);
				break;
			case "alignment":
				this.reader.SkipElement();
				break;
			case "border":
				this.owner.轊().訧(this.reader);
				break;
			case "protection":
				this.reader.SkipElement();
				break;
			case "extLst":
				this.reader.SkipElement();
				break;
			default:
				((龺)this.reader).麳();
				break;
			}
		}
	}

	private sealed class NumberFormatLoader {
		public ElementReader reader;

		public string formatCode;

		public int formatId;

		internal void ReadAttribute()
		{
			// Unrecognized attributes are consumed through ReadPreserveSpace.
			switch (this.reader.땍())
			{
			case "formatCode":
				this.formatCode = this.reader.謮();
				break;
			case "numFmtId":
				this.formatId = ((龺)this.reader).陻();
				break;
			default:
				((龺)this.reader).ReadPreserveSpace();
				break;
			}
		}
	}
}
