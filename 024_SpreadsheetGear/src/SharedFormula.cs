/*
 * Stores one cell format (font, number format, border, fill, alignment, protection bits and a
 * parent style link) and the list that holds these formats. Formats are read and written in two
 * encodings: a binary record with packed bit fields (Load, ReadXfRecord, WriteXfRecord) and an XML
 * element with attributes and child elements (ReadXf, WriteXf). Format values outside a record's
 * fixed fields go into FormatExtension entries, grouped per record index in an ExtensionSet and
 * written after all records. Equality and hashing compare cell formats by the identity of their
 * shared parts and the value of their scalar fields, while style formats compare by identity only.
 * InheritFromParent copies each property group from parentXf when neither format sets the matching
 * Apply flag, and the 轊/謮 calls on parts are kept paired around every change of a referenced part.
 */
using System;
using System.Collections.Generic;

internal partial class SharedFormula : 릍<SharedFormula, SharedFormula.CellFormatList>, ꔁ<SharedFormula>
{
	internal partial class CellFormatList : 릍<SharedFormula, SharedFormula.CellFormatList>.EqualityResolver
	{
		/// <summary>
		/// The second base argument is 59 for a style list and 1 for a cell list. isCellStyle
		/// records which kind of list this is; element names, default flags and parent handling
		/// elsewhere in the class depend on it.
		/// </summary>
		internal CellFormatList(溎 workbook, bool cellStyles)
			: base(workbook, cellStyles ? 59 : 1)
		{
			isCellStyle = cellStyles;
		}

		internal bool GetIsCellStyle()
		{
			return isCellStyle;
		}

		/// <summary>
		/// When xf already returns a value from 鍦, that value is returned as is and format is not
		/// applied. Otherwise a copy made by 蹃 gets the new number format and goes through 谵. The
		/// result is stored on xf with 訧, so later calls for the same xf reuse it.
		/// </summary>
		internal SharedFormula GetWithNumberFormat(SharedFormula xf, 鳉 format)
		{
			if (((릍<SharedFormula, CellFormatList>)xf).鍦() != null)
			{
				return ((릍<SharedFormula, CellFormatList>)xf).鍦();
			}
			SharedFormula copy = this.蹃(xf);
			copy.SetNumberFormat(format);
			SharedFormula result = this.谵(copy);
			((릍<SharedFormula, CellFormatList>)xf).訧(result);
			return result;
		}

		/// <summary>
		/// Works like GetWithNumberFormat, but the copy and the 谵 call go through this.鉟().괕()
		/// instead of this list, and the change made to the copy is clearing Locked.
		/// </summary>
		internal SharedFormula GetUnlocked(SharedFormula xf)
		{
			if (((릍<SharedFormula, CellFormatList>)xf).鍦() != null)
			{
				return ((릍<SharedFormula, CellFormatList>)xf).鍦();
			}
			SharedFormula copy = this.鉟().괕().蹃(xf);
			copy.SetLocked(false);
			copy = this.鉟().괕().谵(copy);
			((릍<SharedFormula, CellFormatList>)xf).訧(copy);
			return copy;
		}

		internal override SharedFormula ꨀ()
		{
			return new SharedFormula(this);
		}

		/// <summary>
		/// Compares the cache key of each format's parent by reference, not by value.
		/// InheritFromParent(false) adjusts part references only for formats whose own count from 贼
		/// is already nonzero.
		/// </summary>
		internal void RefreshInheritedFrom(ᾗ style)
		{
			ForEachUnordered(delegate(SharedFormula xf)
			{
				if ((object)xf.GetParentXf().GetCacheKey() == (object)style)
				{
					xf.InheritFromParent(false);
				}
			});
		}

		/// <summary>
		/// In the protection word, value 4 marks a style record and bits 4–15 hold the parent's
		/// index among the records read so far. For example, protection 0x0021 is a locked cell
		/// format whose parent is record 2. An index past the end becomes 0, and a parent that is
		/// not a style is replaced by record 0.
		/// </summary>
		internal SharedFormula ReadXfRecord(疿 reader)
		{
			鯂 font = reader.鉟();
			鳉 numberFormat = reader.麳().뭷().谵(reader);
			ushort protection = ((璸)reader).遑();
			SharedFormula parent = null;
			CellFormatList list = this;
			// count is taken before this record is added, so count == 15 below means this is the
			// sixteenth record.
			int count = reader.exf.鍦.Count;
			SharedFormula xf;
			if ((protection & 4) == 0)
			{
				int parentIndex = protection >> 4;
				if (parentIndex >= reader.exf.鍦.Count)
				{
					parentIndex = 0;
				}
				parent = reader.exf.鍦.訧(parentIndex);
				if (!parent.GetIsStyle())
				{
					parent = reader.exf.鍦.訧(0);
				}
				xf = this.谵();
			}
			else
			{
				// Style records are created in, and later canonicalised through, the list returned
				// by this.鉟().꼣() instead of this list.
				list = this.鉟().꼣();
				xf = list.谵();
			}
			ushort alignment = ((璸)reader).遑();
			// Clears bit value 32 of the third word before it reaches Load.
			ushort indentFlags = (ushort)(((璸)reader).遑() & -33);
			ushort borderLines = ((璸)reader).遑();
			ushort borderColors = ((璸)reader).遑();
			uint moreBorders = ((璸)reader).轊();
			ushort fillColors = ((璸)reader).遑();
			xf.Load(parent, font, numberFormat, protection, alignment, indentFlags, borderLines, borderColors, moreBorders, fillColors);
			// 谵 can return a different instance. That result, not the freshly loaded one, is
			// appended and returned, so record indices point at the final instances.
			xf = list.谵(xf);
			reader.exf.鍦.謮(xf);
			// The record at position 15 is passed to this.鉟().訧 only when it is a cell format.
			if (count == 15 && !xf.GetIsStyle())
			{
				this.鉟().訧(xf);
			}
			return xf;
		}

		/// <summary>
		/// A count attribute only pre-sizes the list. Each xf child is read in order, and any other
		/// child goes to 麳.
		/// </summary>
		internal void ReadXfs(ElementReader reader)
		{
			int count;
			if (reader.訧("count", out count))
			{
				CheckGrowSize(count);
			}
			reader.訧(delegate
			{
				if (reader.둆() == "xf")
				{
					ReadXf(reader);
				}
				else
				{
					((龺)reader).麳();
				}
			});
		}

		/// <summary>
		/// Records are written in the order of xfs, and that order is the index that numFmtId-style
		/// references and xfId attributes rely on. The element name comes from the kind of list.
		/// </summary>
		internal void WriteXfs(ElementWriter writer, List<SharedFormula> xfs)
		{
			writer.訧(GetIsCellStyle() ? "cellStyleXfs" : "cellXfs");
			int count = xfs.Count;
			writer.谵("count", count);
			for (int i = 0; i < count; i++)
			{
				xfs[i].WriteXf(writer);
			}
			writer.訧();
		}

		/// <summary>
		/// The target table is picked by list kind. The xf is appended after 谵, so its position in
		/// target matches its position in the file. The first cell xf read, while target is still
		/// empty, is also passed to this.鉟().訧.
		/// </summary>
		internal void ReadXf(ElementReader reader)
		{
			犪<SharedFormula, CellFormatList> target = (GetIsCellStyle() ? reader.ꇈ().ꟲ.鑭 : reader.ꇈ().ꟲ.鍦);
			SharedFormula xf = this.谵();
			xf.ReadXf(reader);
			xf = this.谵(xf);
			if (target.Count == 0 && !GetIsCellStyle())
			{
				this.鉟().訧(xf);
			}
			target.謮(xf);
		}

		/// <summary>
		/// Record order: style slots 0–15 (with the format from this.鉟().訧() fixed at 15), then
		/// styles whose index is 16 or more, then every cell format numbered on from nextIndex.
		/// position and recordCount are carried through every WriteXfRecord call, and the
		/// ExtensionSet filled along the way is written last with the total record count.
		/// </summary>
		internal void WriteXfRecords(疿 writer)
		{
			SharedFormula normalXf = this.鉟().訧();
			((뢆<SharedFormula>)normalXf).訧(15);
			int nextIndex = 16;
			SharedFormula[] slots = new SharedFormula[16];
			slots[15] = normalXf;
			ExtensionSet extensions = default(ExtensionSet);
			this.鉟().꼣().訧(delegate(SharedFormula style)
			{
				// nextIndex is passed by reference, so indices handed out past the fixed slots
				// come from the same counter later used for cell formats. A negative result stores
				// 0; such styles fill no slot and fail the ≥16 test below, so they get no record.
				int index = style.GetCacheKey().訧(ref nextIndex);
				if (index >= 0)
				{
					((뢆<SharedFormula>)style).訧(index);
					if (index < slots.Length)
					{
						slots[index] = style;
					}
				}
				else
				{
					((뢆<SharedFormula>)style).訧(0);
				}
			});
			SharedFormula filler = null;
			int recordCount = 0;
			uint position = 0u;
			for (int i = 0; i < slots.Length; i++)
			{
				SharedFormula xf = slots[i];
				// Empty slots 1–14 all reuse one filler format, built once with defaults and every
				// Apply flag except font. Its index is overwritten with each gap it fills.
				if (xf == null && i >= 1 && i <= 14)
				{
					if (filler == null)
					{
						filler = this.鉟().꼣().ꨀ();
						filler.InitializeDefaults();
						// These five Apply flags are set on the filler; ApplyFont is left clear.
						filler.flags |= CellFormatFlags.ApplyNumberFormat | CellFormatFlags.ApplyAlignment | CellFormatFlags.ApplyBorder | CellFormatFlags.ApplyFill | CellFormatFlags.ApplyProtection;
						((릍<SharedFormula, CellFormatList>)filler).訧();
					}
					xf = filler;
					((뢆<SharedFormula>)xf).訧(i);
				}
				// recordCount++ gives each record its zero-based position, which extension groups
				// use as their xf index.
				position = xf.WriteXfRecord(writer, position, ref extensions, recordCount++);
			}
			this.鉟().꼣().訧(delegate(SharedFormula style)
			{
				if (((뢆<SharedFormula>)style).訧() >= 16)
				{
					position = style.WriteXfRecord(writer, position, ref extensions, recordCount++);
				}
			});
			// The format from this.鉟().訧() is skipped here because it was already written in slot
			// 15.
			this.訧(delegate(SharedFormula xf)
			{
				if ((object)xf != (object)normalXf)
				{
					((뢆<SharedFormula>)xf).訧(nextIndex++);
					position = xf.WriteXfRecord(writer, position, ref extensions, recordCount++);
				}
			});
			extensions.Write(writer, recordCount, position);
		}
	}

	internal partial struct FormatExtension
	{
		/// <summary>
		/// The font scheme is kept in the same byte field as the indent value; FontScheme entries
		/// use it only through these two helpers.
		/// </summary>
		private SpreadsheetGear.Themes.ThemeFont GetFontScheme()
		{
			return (SpreadsheetGear.Themes.ThemeFont)value;
		}

		private void SetFontScheme(SpreadsheetGear.Themes.ThemeFont fontScheme)
		{
			value = (byte)fontScheme;
		}

		internal FormatExtension(ExtensionKind extensionKind, 豙 extensionColor)
		{
			kind = extensionKind;
			color = extensionColor;
			value = 0;
			gradient = null;
		}

		internal FormatExtension(ExtensionKind extensionKind, SpreadsheetGear.Themes.ThemeFont fontScheme)
		{
			kind = extensionKind;
			color = default(豙);
			value = 0;
			gradient = null;
			SetFontScheme(fontScheme);
		}

		internal FormatExtension(ExtensionKind extensionKind, int extensionValue)
		{
			kind = extensionKind;
			color = default(豙);
			// The value is truncated to a byte.
			value = (byte)extensionValue;
			gradient = null;
		}

		internal FormatExtension(ExtensionKind extensionKind, 骻.acz extensionGradient)
		{
			kind = extensionKind;
			color = default(豙);
			value = 0;
			gradient = extensionGradient;
		}

		/// <summary>
		/// Every entry starts with its kind word. The next word is a fixed 5, 6 or 20 for font
		/// scheme, indent and color entries; gradient entries let the gradient write everything
		/// after the kind.
		/// </summary>
		internal void Write(疿 writer)
		{
			switch (kind)
			{
			case ExtensionKind.FontScheme:
				((璸)writer).贼((int)kind);
				((璸)writer).贼(5);
				writer.酘((int)GetFontScheme());
				break;
			case ExtensionKind.Indent:
				((璸)writer).贼((int)kind);
				((璸)writer).贼(6);
				((璸)writer).贼((int)value);
				break;
			case ExtensionKind.GradientFill:
				((璸)writer).贼((int)kind);
				gradient.訧(writer);
				break;
			default:
				((璸)writer).贼((int)kind);
				((璸)writer).贼(20);
				((璸)writer).贼((int)(byte)color.酘());
				// For a color of type 谵, the RGB channels are packed low to high. For example,
				// R=0x12, G=0x34, B=0x56 is written as 0x563412. For other types other than 訧, an
				// index from 豙.訧 is written, followed by the scheme index after 송.訧 adjusts it.
				switch (color.酘())
				{
				case 豙.abx.訧:
					((璸)writer).谵(6);
					break;
				case 豙.abx.谵:
				{
					((璸)writer).谵(2);
					SpreadsheetGear.Color rgb = color.贼();
					int num = rgb.R | (rgb.G << 8) | (rgb.B << 16);
					writer.轊(num);
					break;
				}
				default:
				{
					writer.遑((int)豙.訧(color.馐()));
					SpreadsheetGear.Themes.ColorSchemeIndex schemeIndex = color.遑();
					송.訧(ref schemeIndex);
					writer.轊((int)schemeIndex);
					break;
				}
				}
				((璸)writer).谵(8);
				break;
			}
		}

		internal partial class ExtensionGroup
		{
			internal SharedFormula GetFormat()
			{
				return format;
			}

			internal int GetIndex()
			{
				return index;
			}

			/// <summary>
			/// A group collects the extension entries of one record, identified by xfIndex, in the
			/// order they are added.
			/// </summary>
			internal ExtensionGroup(SharedFormula xf, int xfIndex)
			{
				format = xf;
				index = xfIndex;
				extensions = new List<FormatExtension>();
			}

			internal void Add(ref FormatExtension extension)
			{
				extensions.Add(extension);
			}

			internal void Add(FormatExtension extension)
			{
				extensions.Add(extension);
			}

			internal bool Matches(SharedFormula xf, int xfIndex)
			{
				if ((object)format == (object)GetFormat())
				{
					return index == xfIndex;
				}
				return false;
			}

			/// <summary>
			/// Writes one record: a header of 2173, 12, the record index, 2 and the entry count,
			/// then each entry. The entries keep their insertion order.
			/// </summary>
			internal void WriteRecord(疿 writer)
			{
				writer.謮(疿.RecordId.赠);
				((璸)writer).贼(2173);
				((璸)writer).谵(12);
				((璸)writer).贼(index);
				((璸)writer).谵(2);
				((璸)writer).贼(extensions.Count);
				for (int i = 0; i < extensions.Count; i++)
				{
					extensions[i].Write(writer);
				}
				writer.谵();
			}

			/// <summary>
			/// Writes nothing for an empty group. Otherwise it writes a 0, 65535, 0 prefix and the
			/// count before the entries.
			/// </summary>
			internal void WriteEmbedded(疿 writer)
			{
				int count = extensions.Count;
				if (count != 0)
				{
					((璸)writer).贼(0);
					((璸)writer).贼(65535);
					((璸)writer).贼(0);
					((璸)writer).贼(count);
					for (int i = 0; i < count; i++)
					{
						extensions[i].Write(writer);
					}
				}
			}
		}
	}

	internal partial struct ExtensionSet
	{
		/// <summary>
		/// groups is created lazily, so a null list counts as zero groups.
		/// </summary>
		internal int GetGroupCount()
		{
			if (groups == null)
			{
				return 0;
			}
			return groups.Count;
		}

		/// <summary>
		/// Extensions are kept only when the list of xf reports 遑().gjs. Only the last group is
		/// checked before a new one is opened, so all entries for one record must be added in a
		/// row; WriteXfRecord does this by adding one format's entries before the next record.
		/// </summary>
		internal void Add(SharedFormula xf, int xfIndex, FormatExtension extension)
		{
			if (((릍<SharedFormula, CellFormatList>)xf).遑().gjs)
			{
				if (groups == null)
				{
					groups = new List<FormatExtension.ExtensionGroup>();
				}
				FormatExtension.ExtensionGroup group = null;
				if (groups.Count == 0 || !(group = groups[groups.Count - 1]).Matches(xf, xfIndex))
				{
					groups.Add(group = new FormatExtension.ExtensionGroup(xf, xfIndex));
				}
				group.Add(ref extension);
			}
		}

		/// <summary>
		/// Writes nothing when no extension was ever added. Otherwise it writes a header record
		/// with 2172, 12, the record count and the stream position given by the caller, then one
		/// record per group in the order the groups were created.
		/// </summary>
		internal void Write(疿 writer, int xfCount, uint position)
		{
			if (groups != null)
			{
				writer.謮(疿.RecordId.豙);
				((璸)writer).贼(2172);
				((璸)writer).谵(12);
				((璸)writer).贼(xfCount);
				((璸)writer).訧(position);
				writer.谵();
				for (int i = 0; i < groups.Count; i++)
				{
					groups[i].WriteRecord(writer);
				}
			}
		}
	}

	internal SharedFormula(CellFormatList list)
		: base(list)
	{
	}

	/// <summary>
	/// Covers the same fields that 茚 compares for cell formats. Styles use the base hash, matching
	/// the identity comparison 茚 uses for them.
	/// </summary>
	public override int GetHashCode()
	{
		if (!GetIsStyle())
		{
			return aeh.訧(aeh.訧(aeh.訧(aeh.訧(font.GetBaseHashCode(), numberFormat.馐(), border.GetBaseHashCode(), fill.GetBaseHashCode()), (int)flags, horizontalAlign, verticalAlign), readingOrder, indent, parentXf.GetBaseHashCode()), (int)textRotation);
		}
		return GetBaseHashCode();
	}

	internal bool HasBorderOrFill()
	{
		return border.鉟() || fill.馐();
	}

	/// <summary>
	/// Font, number format, border and fill are compared by reference, so two cell formats are
	/// equal only when they share the same part instances. Flags, alignment, rotation and indent
	/// are compared by value.
	/// </summary>
	bool ꔁ<SharedFormula>.茚(SharedFormula other)
	{
		if (!GetIsStyle())
		{
			if ((object)font == (object)other.font && (object)numberFormat == (object)other.numberFormat && (object)border == (object)other.border && (object)fill == (object)other.fill && flags == other.flags && horizontalAlign == other.horizontalAlign && verticalAlign == other.verticalAlign && readingOrder == other.readingOrder && textRotation == other.textRotation && indent == other.indent)
			{
				return (object)parentXf == (object)other.parentXf;
			}
			return false;
		}
		return (object)this == (object)other;
	}

	internal bool GetJustifyLastLine()
	{
		return (flags & CellFormatFlags.JustifyLastLine) != 0;
	}

	internal void SetJustifyLastLine(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.JustifyLastLine;
		}
		else
		{
			flags &= ~CellFormatFlags.JustifyLastLine;
		}
	}

	internal 鯂 GetFont()
	{
		return font;
	}

	/// <summary>
	/// When 鮞() is nonzero, 轊 is called on the new font before 謮 on the old one. Passing the
	/// current font therefore makes a balanced pair on the same instance.
	/// </summary>
	internal void SetFont(鯂 value)
	{
		if (base.鮞() != 0)
		{
			if (value != null)
			{
				((릍<鯂, 鯂.adj>)value).轊();
			}
			if (font != null)
			{
				((릍<鯂, 鯂.adj>)font).謮();
			}
		}
		font = value;
	}

	internal 鳉 GetNumberFormat()
	{
		return numberFormat;
	}

	internal void SetNumberFormat(鳉 value)
	{
		numberFormat = value;
	}

	internal bool GetHidden()
	{
		return (flags & CellFormatFlags.Hidden) != 0;
	}

	internal void SetHidden(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.Hidden;
		}
		else
		{
			flags &= ~CellFormatFlags.Hidden;
		}
	}

	internal bool GetIsStyle()
	{
		return (flags & CellFormatFlags.IsStyle) != 0;
	}

	internal void SetIsStyle(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.IsStyle;
		}
		else
		{
			flags &= ~CellFormatFlags.IsStyle;
		}
	}

	internal bool GetQuotePrefix()
	{
		return (flags & CellFormatFlags.QuotePrefix) != 0;
	}

	internal void SetQuotePrefix(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.QuotePrefix;
		}
		else
		{
			flags &= ~CellFormatFlags.QuotePrefix;
		}
	}

	internal bool GetLocked()
	{
		return (flags & CellFormatFlags.Locked) != 0;
	}

	internal void SetLocked(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.Locked;
		}
		else
		{
			flags &= ~CellFormatFlags.Locked;
		}
	}

	internal SpreadsheetGear.HAlign GetHorizontalAlign()
	{
		return (SpreadsheetGear.HAlign)horizontalAlign;
	}

	internal void SetHorizontalAlign(SpreadsheetGear.HAlign value)
	{
		horizontalAlign = (byte)value;
	}

	internal int GetIndent()
	{
		return indent;
	}

	internal void SetIndent(int value)
	{
		indent = (byte)value;
	}

	internal 竢 GetBorder()
	{
		return border;
	}

	/// <summary>
	/// Same paired 轊/謮 handling as SetFont, applied to the border.
	/// </summary>
	internal void SetBorder(竢 value)
	{
		if (base.鮞() != 0)
		{
			if (value != null)
			{
				((릍<竢, 竢.abh>)value).轊();
			}
			if (border != null)
			{
				((릍<竢, 竢.abh>)border).謮();
			}
		}
		border = value;
	}

	internal 骻 GetFill()
	{
		return fill;
	}

	/// <summary>
	/// Same paired 轊/謮 handling as SetFont, applied to the fill.
	/// </summary>
	internal void SetFill(骻 value)
	{
		if (base.鮞() != 0)
		{
			if (value != null)
			{
				((릍<骻, 骻.acy>)value).轊();
			}
			if (fill != null)
			{
				((릍<骻, 骻.acy>)fill).謮();
			}
		}
		fill = value;
	}

	/// <summary>
	/// Stored values 0–90 are returned as is, and 91–180 map to negative angles via 90 - num (for
	/// example, 135 returns -45). Any stored value above 180 returns 255.
	/// </summary>
	internal int GetTextRotation()
	{
		int num = textRotation;
		if (num > 90)
		{
			if (num <= 180)
			{
				return 90 - num;
			}
			return 255;
		}
		return num;
	}

	/// <summary>
	/// Inverse of GetTextRotation: a negative value is stored as 90 - value, so -45 becomes 135.
	/// Non-negative values, including 255, are stored unchanged.
	/// </summary>
	internal void SetTextRotation(int value)
	{
		if (value >= 0)
		{
			textRotation = (byte)value;
		}
		else
		{
			textRotation = (byte)(90 - value);
		}
	}

	/// <summary>
	/// Reads and writes the same QuotePrefix bit as GetQuotePrefix and SetQuotePrefix.
	/// </summary>
	internal bool GetPrefixCharacter()
	{
		return (flags & CellFormatFlags.QuotePrefix) != 0;
	}

	internal void SetPrefixCharacter(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.QuotePrefix;
		}
		else
		{
			flags &= ~CellFormatFlags.QuotePrefix;
		}
	}

	internal int GetReadingOrder()
	{
		return readingOrder;
	}

	internal void SetReadingOrder(int value)
	{
		readingOrder = (byte)value;
	}

	internal bool GetShrinkToFit()
	{
		return (flags & CellFormatFlags.ShrinkToFit) != 0;
	}

	internal void SetShrinkToFit(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.ShrinkToFit;
		}
		else
		{
			flags &= ~CellFormatFlags.ShrinkToFit;
		}
	}

	internal override SharedFormula GetSelf()
	{
		return this;
	}

	internal bool GetApplyNumberFormat()
	{
		return (flags & CellFormatFlags.ApplyNumberFormat) != 0;
	}

	internal void SetApplyNumberFormat(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.ApplyNumberFormat;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyNumberFormat;
		}
	}

	internal bool GetApplyFont()
	{
		return (flags & CellFormatFlags.ApplyFont) != 0;
	}

	internal void SetApplyFont(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.ApplyFont;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyFont;
		}
	}

	internal bool GetApplyAlignment()
	{
		return (flags & CellFormatFlags.ApplyAlignment) != 0;
	}

	internal void SetApplyAlignment(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.ApplyAlignment;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyAlignment;
		}
	}

	internal bool GetApplyBorder()
	{
		return (flags & CellFormatFlags.ApplyBorder) != 0;
	}

	internal void SetApplyBorder(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.ApplyBorder;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyBorder;
		}
	}

	internal bool GetApplyFill()
	{
		return (flags & CellFormatFlags.ApplyFill) != 0;
	}

	internal void SetApplyFill(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.ApplyFill;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyFill;
		}
	}

	internal bool GetApplyProtection()
	{
		return (flags & CellFormatFlags.ApplyProtection) != 0;
	}

	internal void SetApplyProtection(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.ApplyProtection;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyProtection;
		}
	}

	/// <summary>
	/// The Inherit accessors are the inverse of the Apply accessors on the same flag bits:
	/// inheriting means the Apply bit is clear.
	/// </summary>
	internal bool GetInheritNumberFormat()
	{
		return (flags & CellFormatFlags.ApplyNumberFormat) == 0;
	}

	internal void SetInheritNumberFormat(bool value)
	{
		if (!value)
		{
			flags |= CellFormatFlags.ApplyNumberFormat;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyNumberFormat;
		}
	}

	internal bool GetInheritFont()
	{
		return (flags & CellFormatFlags.ApplyFont) == 0;
	}

	internal void SetInheritFont(bool value)
	{
		if (!value)
		{
			flags |= CellFormatFlags.ApplyFont;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyFont;
		}
	}

	internal bool GetInheritAlignment()
	{
		return (flags & CellFormatFlags.ApplyAlignment) == 0;
	}

	internal void SetInheritAlignment(bool value)
	{
		if (!value)
		{
			flags |= CellFormatFlags.ApplyAlignment;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyAlignment;
		}
	}

	internal bool GetInheritBorder()
	{
		return (flags & CellFormatFlags.ApplyBorder) == 0;
	}

	internal void SetInheritBorder(bool value)
	{
		if (!value)
		{
			flags |= CellFormatFlags.ApplyBorder;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyBorder;
		}
	}

	internal bool GetInheritFill()
	{
		return (flags & CellFormatFlags.ApplyFill) == 0;
	}

	internal void SetInheritFill(bool value)
	{
		if (!value)
		{
			flags |= CellFormatFlags.ApplyFill;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyFill;
		}
	}

	internal bool GetInheritProtection()
	{
		return (flags & CellFormatFlags.ApplyProtection) == 0;
	}

	internal void SetInheritProtection(bool value)
	{
		if (!value)
		{
			flags |= CellFormatFlags.ApplyProtection;
		}
		else
		{
			flags &= ~CellFormatFlags.ApplyProtection;
		}
	}

	internal object GetTag()
	{
		return tag;
	}

	internal void SetTag(object value)
	{
		tag = value;
	}

	internal SpreadsheetGear.VAlign GetVerticalAlign()
	{
		return (SpreadsheetGear.VAlign)verticalAlign;
	}

	internal void SetVerticalAlign(SpreadsheetGear.VAlign value)
	{
		verticalAlign = (byte)value;
	}

	internal bool HasTextRotation()
	{
		return textRotation != 0;
	}

	internal bool GetWrapText()
	{
		return (flags & CellFormatFlags.WrapText) != 0;
	}

	internal void SetWrapText(bool value)
	{
		if (value)
		{
			flags |= CellFormatFlags.WrapText;
		}
		else
		{
			flags &= ~CellFormatFlags.WrapText;
		}
	}

	/// <summary>
	/// Mirror of 捁. It calls 轊 on every non-null part and on the parent, after passing the signed
	/// text rotation through 颉.蹃 to 酘().遑.
	/// </summary>
	internal override void 戺()
	{
		base.酘().遑(global::颉.蹃(GetTextRotation()));
		if (font != null)
		{
			((릍<鯂, 鯂.adj>)font).轊();
		}
		if (border != null)
		{
			((릍<竢, 竢.abh>)border).轊();
		}
		if (fill != null)
		{
			((릍<骻, 骻.acy>)fill).轊();
		}
		if (parentXf != null)
		{
			((릍<SharedFormula, CellFormatList>)parentXf).轊();
		}
	}

	/// <summary>
	/// Unlike 捁, this clears the part fields without calling 謮 on them.
	/// </summary>
	internal override void ResetAll()
	{
		base.ResetAll();
		font = null;
		fill = null;
		border = null;
		numberFormat = null;
		SetCacheKey(null);
		parentXf = null;
	}

	/// <summary>
	/// Copies from source, which may belong to another workbook. Font, border and fill always go
	/// through this workbook's tables. The number format is reused only when both share the same
	/// 酘(); otherwise it is mapped.
	/// </summary>
	internal override void glh(SharedFormula source)
	{
		font = base.酘().뱾().謮(source.font);
		numberFormat = (((object)base.酘() == (object)((릍<SharedFormula, CellFormatList>)source).酘()) ? source.numberFormat : base.酘().뭷().訧(source.numberFormat));
		border = base.酘().갎().謮(source.border);
		fill = base.酘().dks().謮(source.fill);
		flags = source.flags;
		horizontalAlign = source.horizontalAlign;
		verticalAlign = source.verticalAlign;
		readingOrder = source.readingOrder;
		textRotation = source.textRotation;
		indent = source.indent;
		// GetIsStyle reads the flags just copied from source. A style copied into a cell list
		// becomes a cell format with all Apply bits and IsStyle cleared, and the style itself
		// becomes its parent.
		if (GetIsStyle())
		{
			if (!base.鉟().GetIsCellStyle())
			{
				flags &= ~(CellFormatFlags.ApplyMask | CellFormatFlags.IsStyle);
				parentXf = source;
			}
		}
		else if ((object)base.鉟() == (object)((릍<SharedFormula, CellFormatList>)source).鉟())
		{
			parentXf = source.parentXf;
		}
		else
		{
			// A cell format from another list is re-parented by its parent's cache key. When 馐()
			// is true, the key is looked up with 訧(鞂(), 陻()); otherwise it is looked up by the
			// indexer and created with 轊 when absent.
			ᾗ.afv styles = base.酘().퀃();
			ᾗ style = source.parentXf.GetCacheKey();
			if (style.馐())
			{
				ᾗ builtInStyle = styles.訧(style.鞂(), style.陻());
				parentXf = builtInStyle.酘();
			}
			else
			{
				ᾗ existing = styles[style];
				if (existing == null)
				{
					existing = styles.轊(style);
					((릍<ᾗ, ᾗ.afv>)existing).轊();
				}
				parentXf = existing.酘();
			}
		}
		base.訧();
	}

	internal bool HasSameBorder(SharedFormula other)
	{
		return (object)border == (object)other.border;
	}

	internal void CopyBorder(SharedFormula other)
	{
		border = other.border;
	}

	/// <summary>
	/// Returns this when 訧 yields the same border instance. Otherwise it returns a canonicalised
	/// copy, so callers must use the returned format.
	/// </summary>
	internal SharedFormula WithBorders(秛[] lines)
	{
		竢 newBorder = border.訧(lines);
		if ((object)newBorder != (object)border)
		{
			CellFormatList list = base.鉟();
			SharedFormula copy = list.蹃(this);
			copy.border = newBorder;
			return list.谵(copy);
		}
		return this;
	}

	internal SharedFormula WithMergedBorder(SharedFormula other)
	{
		竢 newBorder = border.訧(other.border);
		if ((object)newBorder != (object)border)
		{
			CellFormatList list = base.鉟();
			SharedFormula copy = list.蹃(this);
			copy.border = newBorder;
			return list.谵(copy);
		}
		return this;
	}

	/// <summary>
	/// True only when flag is clear in both sets.
	/// </summary>
	private static bool NeitherApplies(CellFormatFlags first, CellFormatFlags second, CellFormatFlags flag)
	{
		if ((first & flag) == 0 && (second & flag) == 0)
		{
			return true;
		}
		return false;
	}

	/// <summary>
	/// The count from 贼 is read first and handed back to base.訧 at the end. In between, each
	/// property group is taken from the parent when neither this format nor the parent sets its
	/// Apply flag. For example, with ApplyFont clear on both, the parent's font replaces this one;
	/// if the parent sets ApplyFont, this format keeps its own font.
	/// </summary>
	internal void InheritFromParent(bool forceReferences)
	{
		uint referenceCount = base.贼();
		// Parts are only 轊/謮-paired when this format already has a nonzero count or the caller
		// forces it, as ChangeParent does.
		bool addReferences = referenceCount != 0 || forceReferences;
		SharedFormula parent = GetParentXf();
		if (NeitherApplies(GetFlags(), parent.GetFlags(), CellFormatFlags.ApplyNumberFormat))
		{
			numberFormat = parent.numberFormat;
		}
		if (NeitherApplies(GetFlags(), parent.GetFlags(), CellFormatFlags.ApplyFont))
		{
			鯂 parentFont = GetParentXf().font;
			if (addReferences)
			{
				((릍<鯂, 鯂.adj>)parentFont).轊();
				((릍<鯂, 鯂.adj>)font).謮();
			}
			font = parentFont;
		}
		if (NeitherApplies(GetFlags(), parent.GetFlags(), CellFormatFlags.ApplyAlignment))
		{
			// Only the bits under AlignmentMask are taken from the parent; all other flag bits are
			// kept.
			flags = (flags & ~CellFormatFlags.AlignmentMask) | (parent.flags & CellFormatFlags.AlignmentMask);
			horizontalAlign = parent.horizontalAlign;
			verticalAlign = parent.verticalAlign;
			indent = parent.indent;
			textRotation = parent.textRotation;
		}
		if (NeitherApplies(GetFlags(), parent.GetFlags(), CellFormatFlags.ApplyBorder))
		{
			竢 parentBorder = GetParentXf().border;
			if (addReferences)
			{
				((릍<竢, 竢.abh>)parentBorder).轊();
				((릍<竢, 竢.abh>)border).謮();
			}
			border = parentBorder;
		}
		if (NeitherApplies(GetFlags(), parent.GetFlags(), CellFormatFlags.ApplyFill))
		{
			骻 parentFill = GetParentXf().fill;
			if (addReferences)
			{
				((릍<骻, 骻.acy>)parentFill).轊();
				((릍<骻, 骻.acy>)fill).謮();
			}
			fill = parentFill;
		}
		if (NeitherApplies(GetFlags(), parent.GetFlags(), CellFormatFlags.ApplyProtection))
		{
			flags = (flags & ~CellFormatFlags.ProtectionMask) | (parent.flags & CellFormatFlags.ProtectionMask);
		}
		base.訧(referenceCount);
	}

	internal CellFormatFlags GetFlags()
	{
		return flags;
	}

	internal void SetFlags(CellFormatFlags value)
	{
		flags = value;
	}

	/// <summary>
	/// A working copy of the font, and in the overload below of the fill, is made once on first
	/// use, so several extension entries edit the same copy.
	/// </summary>
	internal 鯂 EnsureCopy(ref 鯂 copy)
	{
		if (copy == null)
		{
			copy = base.酘().뱾().蹃(font);
		}
		return copy;
	}

	internal 骻 EnsureCopy(ref 骻 copy)
	{
		if (copy == null)
		{
			copy = base.酘().dks().蹃(fill);
		}
		return copy;
	}

	/// <summary>
	/// The line is read, recoloured and stored back with 訧(index, line), so the change reaches the
	/// border copy.
	/// </summary>
	internal void ReadBorderColor(疿 reader, ref 竢 copy, SpreadsheetGear.BordersIndex index)
	{
		if (copy == null)
		{
			copy = base.酘().갎().蹃(border);
		}
		秛 line = copy.訧(index);
		line.謮(ReadExtendedColor(reader));
		copy.訧(index, line);
	}

	/// <summary>
	/// Each entry starts with a word whose low byte is the kind, followed by a word that is read
	/// and discarded. Font, fill and border edits collect on lazy copies, and each changed part is
	/// canonicalised and installed once after the loop through the setters, keeping their 轊/謮
	/// pairing.
	/// </summary>
	internal void ReadExtensions(疿 reader, int count)
	{
		鯂 newFont = null;
		骻 newFill = null;
		竢 newBorder = null;
		for (int i = 0; i < count; i++)
		{
			ExtensionKind kind = (ExtensionKind)(byte)((璸)reader).遑();
			((璸)reader).遑();
			switch (kind)
			{
			case ExtensionKind.PatternForegroundColor:
				EnsureCopy(ref newFill).贼(ReadColor(reader));
				break;
			case ExtensionKind.PatternBackgroundColor:
				EnsureCopy(ref newFill).谵(ReadColor(reader));
				break;
			// For a Solid pattern, ForegroundColor goes to 贼 and BackgroundColor to 谵; for any
			// other pattern the two are swapped.
			case ExtensionKind.ForegroundColor:
				EnsureCopy(ref newFill);
				if (newFill.鞂() == SpreadsheetGear.Pattern.Solid)
				{
					newFill.贼(ReadExtendedColor(reader));
				}
				else
				{
					newFill.谵(ReadExtendedColor(reader));
				}
				break;
			case ExtensionKind.BackgroundColor:
				EnsureCopy(ref newFill);
				if (newFill.鞂() == SpreadsheetGear.Pattern.Solid)
				{
					newFill.谵(ReadExtendedColor(reader));
				}
				else
				{
					newFill.贼(ReadExtendedColor(reader));
				}
				break;
			case ExtensionKind.FontColor:
				EnsureCopy(ref newFont).訧(ReadExtendedColor(reader));
				break;
			case ExtensionKind.FontScheme:
				EnsureCopy(ref newFont).謮((SpreadsheetGear.Themes.ThemeFont)(int)((璸)reader).鞂());
				break;
			case ExtensionKind.TopBorderColor:
				ReadBorderColor(reader, ref newBorder, SpreadsheetGear.BordersIndex.EdgeTop);
				break;
			case ExtensionKind.BottomBorderColor:
				ReadBorderColor(reader, ref newBorder, SpreadsheetGear.BordersIndex.EdgeBottom);
				break;
			case ExtensionKind.LeftBorderColor:
				ReadBorderColor(reader, ref newBorder, SpreadsheetGear.BordersIndex.EdgeLeft);
				break;
			case ExtensionKind.RightBorderColor:
				ReadBorderColor(reader, ref newBorder, SpreadsheetGear.BordersIndex.EdgeRight);
				break;
			// The color goes to DiagonalDown when 鞂() is true, otherwise to DiagonalUp when 陻() is
			// true. If neither holds, the color is still read so the following entries stay
			// aligned.
			case ExtensionKind.DiagonalBorderColor:
				if (newBorder == null)
				{
					newBorder = base.酘().갎().蹃(border);
				}
				if (newBorder.鞂())
				{
					ReadBorderColor(reader, ref newBorder, SpreadsheetGear.BordersIndex.DiagonalDown);
				}
				else if (newBorder.陻())
				{
					ReadBorderColor(reader, ref newBorder, SpreadsheetGear.BordersIndex.DiagonalUp);
				}
				else
				{
					ReadExtendedColor(reader);
				}
				break;
			case ExtensionKind.Indent:
				indent = (byte)((璸)reader).遑();
				break;
			// Any kind not listed is read as gradient data through the fill copy's 颉().
			default:
				EnsureCopy(ref newFill).酘();
				newFill.颉().謮(reader);
				break;
			}
		}
		if (newFont != null)
		{
			SetFont(base.酘().뱾().谵(newFont));
		}
		if (newFill != null)
		{
			SetFill(base.酘().dks().谵(newFill));
		}
		if (newBorder != null)
		{
			SetBorder(base.酘().갎().谵(newBorder));
		}
	}

	internal 豙 ReadExtendedColor(疿 reader)
	{
		return reader.蹃();
	}

	internal 豙 ReadColor(疿 reader)
	{
		return reader.轊();
	}

	/// <summary>
	/// Inverse of WriteXfRecord. protection: bits 1, 2, 4 and 8 are Locked, Hidden, IsStyle and
	/// QuotePrefix. alignment: bits 0–2 horizontal, bit 3 wrap, bits 4–6 vertical, bit 7 justify
	/// last line, bits 8–15 rotation. indentFlags: bits 0–3 indent, bit 4 shrink, bits 6–7 reading
	/// order, bits 10–15 the six Apply flags. Bit 14 of fillColors is PivotButton.
	/// </summary>
	internal void Load(SharedFormula parent, 鯂 xfFont, 鳉 xfNumberFormat, ushort protection, ushort alignment, ushort indentFlags, ushort borderLines, ushort borderColors, uint moreBorders, ushort fillColors)
	{
		parentXf = parent;
		SetFont(xfFont);
		numberFormat = xfNumberFormat;
		CellFormatFlags newFlags = CellFormatFlags.None;
		if ((protection & 1) != 0)
		{
			newFlags |= CellFormatFlags.Locked;
		}
		if ((protection & 2) != 0)
		{
			newFlags |= CellFormatFlags.Hidden;
		}
		if ((protection & 4) != 0)
		{
			newFlags |= CellFormatFlags.IsStyle;
		}
		if ((protection & 8) != 0)
		{
			newFlags |= CellFormatFlags.QuotePrefix;
		}
		horizontalAlign = (byte)(alignment & 7);
		if ((alignment & 8) != 0)
		{
			newFlags |= CellFormatFlags.WrapText;
		}
		verticalAlign = (byte)((alignment >> 4) & 7);
		if ((alignment & 0x80) != 0)
		{
			newFlags |= CellFormatFlags.JustifyLastLine;
		}
		textRotation = (byte)(alignment >> 8);
		indent = (byte)(indentFlags & 0xF);
		if ((indentFlags & 0x10) != 0)
		{
			newFlags |= CellFormatFlags.ShrinkToFit;
		}
		readingOrder = (byte)((indentFlags & 0xC0) >> 6);
		if ((indentFlags & 0x400) != 0)
		{
			newFlags |= CellFormatFlags.ApplyNumberFormat;
		}
		if ((indentFlags & 0x800) != 0)
		{
			newFlags |= CellFormatFlags.ApplyFont;
		}
		if ((indentFlags & 0x1000) != 0)
		{
			newFlags |= CellFormatFlags.ApplyAlignment;
		}
		if ((indentFlags & 0x2000) != 0)
		{
			newFlags |= CellFormatFlags.ApplyBorder;
		}
		if ((indentFlags & 0x4000) != 0)
		{
			newFlags |= CellFormatFlags.ApplyFill;
		}
		if ((indentFlags & 0x8000) != 0)
		{
			newFlags |= CellFormatFlags.ApplyProtection;
		}
		if ((fillColors & 0x4000) != 0)
		{
			newFlags |= CellFormatFlags.PivotButton;
		}
		flags = newFlags;
		// Four-bit line styles come from borderLines: left, right, top and bottom from low to
		// high. Seven-bit colors come from borderColors (left, right) and moreBorders (top,
		// bottom, diagonal); moreBorders bits 21–24 hold the diagonal style. Bits 14 and 15 of
		// borderColors set the two diagonal flags.
		秛 bottom = 秛.訧((磔)((borderLines >> 12) & 0xF), 켠.镴((int)(moreBorders >> 7) & 0x7F));
		秛 diagonal = 秛.訧((磔)(int)((moreBorders >> 21) & 0xF), 켠.镴((int)(moreBorders >> 14) & 0x7F));
		秛 left = 秛.訧((磔)(borderLines & 0xF), 켠.镴(borderColors & 0x7F));
		秛 right = 秛.訧((磔)((borderLines >> 4) & 0xF), 켠.镴((borderColors >> 7) & 0x7F));
		秛 top = 秛.訧((磔)((borderLines >> 8) & 0xF), 켠.镴((int)moreBorders & 0x7F));
		竢.abj diagonalFlags = 竢.abj.訧;
		if ((borderColors & 0x4000) != 0)
		{
			diagonalFlags |= 竢.abj.谵;
		}
		if ((borderColors & 0x8000) != 0)
		{
			diagonalFlags |= 竢.abj.謮;
		}
		border = base.酘().갎().訧(top, left, bottom, right, diagonal, diagonalFlags);
		// The pattern is moreBorders bits 26–31, and the fill colors are two seven-bit fields of
		// fillColors. With pattern 0 both become 82. Otherwise colors outside 8–63 are clamped:
		// foreground to 64 (65 for Solid) and background to 65. For example, a Solid fill with
		// foreground 70 loads as 65.
		SpreadsheetGear.Pattern pattern = (SpreadsheetGear.Pattern)(int)(moreBorders >> 26);
		int num = fillColors & 0x7F;
		int num2 = (fillColors >> 7) & 0x7F;
		if ((int)pattern == 0)
		{
			num = (num2 = 82);
		}
		else
		{
			if (骻.谵(pattern))
			{
				쟯.訧(ref num, ref num2);
			}
			if (num < 8 || num >= 64)
			{
				num = ((pattern != SpreadsheetGear.Pattern.Solid) ? 64 : 65);
			}
			if (num2 < 8 || num2 >= 64)
			{
				num2 = 65;
			}
		}
		豙 foreground = 豙.谵(num);
		豙 background = 豙.谵(num2);
		fill = base.酘().dks().訧(pattern, foreground, background);
		base.訧();
	}

	/// <summary>
	/// Takes font, number format, border and fill from normalXf, the format returned by
	/// 酘().謮().酘().
	/// </summary>
	internal void InitializeDefaults()
	{
		SharedFormula normalXf = base.酘().謮().酘();
		Initialize(normalXf.font, normalXf.numberFormat, normalXf.border, normalXf.fill);
	}

	/// <summary>
	/// Resets flags to Locked alone and all alignment values to their defaults. A style gets
	/// IsStyle and no parent; a cell format gets workbook.謮().酘() as parent.
	/// </summary>
	internal void Initialize(鯂 xfFont, 鳉 xfNumberFormat, 竢 xfBorder, 骻 xfFill)
	{
		溎 workbook = base.酘();
		font = xfFont;
		numberFormat = xfNumberFormat;
		border = xfBorder;
		fill = xfFill;
		flags = CellFormatFlags.Locked;
		SetHorizontalAlign(SpreadsheetGear.HAlign.General);
		SetVerticalAlign(SpreadsheetGear.VAlign.Bottom);
		SetReadingOrder(0);
		SetTextRotation(0);
		SetIndent(0);
		parentXf = null;
		SetCacheKey(null);
		if (base.鉟().GetIsCellStyle())
		{
			flags |= CellFormatFlags.IsStyle;
		}
		else
		{
			parentXf = workbook.謮().酘();
		}
		base.訧();
	}

	/// <summary>
	/// Unknown values fall back to General here, and to Bottom in ParseVerticalAlign.
	/// </summary>
	private static SpreadsheetGear.HAlign ParseHorizontalAlign(string value)
	{
		switch (value)
		{
		case "center":
			return SpreadsheetGear.HAlign.Center;
		case "centerContinuous":
			return SpreadsheetGear.HAlign.CenterAcrossSelection;
		case "distributed":
			return SpreadsheetGear.HAlign.Distributed;
		case "fill":
			return SpreadsheetGear.HAlign.Fill;
		case "general":
			return SpreadsheetGear.HAlign.General;
		case "justify":
			return SpreadsheetGear.HAlign.Justify;
		case "left":
			return SpreadsheetGear.HAlign.Left;
		case "right":
			return SpreadsheetGear.HAlign.Right;
		default:
			return SpreadsheetGear.HAlign.General;
		}
	}

	private static string FormatHorizontalAlign(SpreadsheetGear.HAlign value)
	{
		switch (value)
		{
		case SpreadsheetGear.HAlign.Center:
			return "center";
		case SpreadsheetGear.HAlign.CenterAcrossSelection:
			return "centerContinuous";
		case SpreadsheetGear.HAlign.Distributed:
			return "distributed";
		case SpreadsheetGear.HAlign.Fill:
			return "fill";
		case SpreadsheetGear.HAlign.General:
			return "general";
		case SpreadsheetGear.HAlign.Justify:
			return "justify";
		case SpreadsheetGear.HAlign.Left:
			return "left";
		case SpreadsheetGear.HAlign.Right:
			return "right";
		default:
			return "general";
		}
	}

	private static SpreadsheetGear.VAlign ParseVerticalAlign(string value)
	{
		switch (value)
		{
		case "bottom":
			return SpreadsheetGear.VAlign.Bottom;
		case "center":
			return SpreadsheetGear.VAlign.Center;
		case "distributed":
			return SpreadsheetGear.VAlign.Distributed;
		case "justify":
			return SpreadsheetGear.VAlign.Justify;
		case "top":
			return SpreadsheetGear.VAlign.Top;
		default:
			return SpreadsheetGear.VAlign.Bottom;
		}
	}

	private static string FormatVerticalAlign(SpreadsheetGear.VAlign value)
	{
		switch (value)
		{
		case SpreadsheetGear.VAlign.Bottom:
			return "bottom";
		case SpreadsheetGear.VAlign.Center:
			return "center";
		case SpreadsheetGear.VAlign.Distributed:
			return "distributed";
		case SpreadsheetGear.VAlign.Justify:
			return "justify";
		case SpreadsheetGear.VAlign.Top:
			return "top";
		default:
			return "bottom";
		}
	}

	/// <summary>
	/// textRotation is read into the stored byte as is, so it uses the 0–180 encoding described at
	/// GetTextRotation. indent and relativeIndent both set the same field. Unknown attributes go to
	/// ReadPreserveSpace.
	/// </summary>
	internal void ReadAlignment(ElementReader reader)
	{
		reader.谵(delegate
		{
			switch (reader.땍())
			{
			case "horizontal":
				horizontalAlign = (byte)ParseHorizontalAlign(((龺)reader).鉟());
				break;
			case "vertical":
				verticalAlign = (byte)ParseVerticalAlign(((龺)reader).鉟());
				break;
			case "textRotation":
				textRotation = (byte)((龺)reader).陻();
				break;
			case "wrapText":
				if (((龺)reader).颉())
				{
					flags |= CellFormatFlags.WrapText;
				}
				else
				{
					flags &= ~CellFormatFlags.WrapText;
				}
				break;
			case "indent":
			case "relativeIndent":
				indent = (byte)((龺)reader).陻();
				break;
			case "justifyLastLine":
				if (((龺)reader).颉())
				{
					flags |= CellFormatFlags.JustifyLastLine;
				}
				else
				{
					flags &= ~CellFormatFlags.JustifyLastLine;
				}
				break;
			case "shrinkToFit":
				if (((龺)reader).颉())
				{
					flags |= CellFormatFlags.ShrinkToFit;
				}
				else
				{
					flags &= ~CellFormatFlags.ShrinkToFit;
				}
				break;
			case "readingOrder":
				readingOrder = (byte)((龺)reader).陻();
				break;
			default:
				((龺)reader).ReadPreserveSpace();
				break;
			}
		});
	}

	/// <summary>
	/// Work is done only while the index is 65535, so each format is collected once. Styles go to
	/// the 鑭 table and cell formats to 鍦, and the font, fill and border register in their own save
	/// tables.
	/// </summary>
	internal void CollectForSave(玱 tables)
	{
		if (((뢆<SharedFormula>)this).訧() == 65535)
		{
			if (GetIsStyle())
			{
				tables.鑭.訧(this);
			}
			else
			{
				tables.鍦.訧(this);
			}
			((릍<SharedFormula, CellFormatList>.EqualityResolver)base.鉟()).訧(this);
			fill.訧((List<骻>)tables.贼);
			((릍<竢, 竢.abh>)border).訧((List<竢>)tables.谵);
			font.訧((List<鯂>)tables.酘);
		}
	}

	/// <summary>
	/// The element is written only when some alignment value differs from the defaults set by
	/// ReadXf. Inside it, each attribute is written only when it differs from its default, and
	/// textRotation is written as the raw stored byte.
	/// </summary>
	internal void WriteAlignment(ElementWriter writer)
	{
		if ((flags & CellFormatFlags.AlignmentMask) != 0 || (int)GetHorizontalAlign() != 0 || GetVerticalAlign() != SpreadsheetGear.VAlign.Bottom || GetTextRotation() != 0 || GetIndent() != 0 || GetReadingOrder() != 0)
		{
			writer.訧("alignment");
			if ((int)GetHorizontalAlign() != 0)
			{
				writer.酘("horizontal", FormatHorizontalAlign(GetHorizontalAlign()));
			}
			if (GetVerticalAlign() != SpreadsheetGear.VAlign.Bottom)
			{
				writer.酘("vertical", FormatVerticalAlign(GetVerticalAlign()));
			}
			if (GetTextRotation() != 0)
			{
				writer.谵("textRotation", (int)textRotation);
			}
			if (GetWrapText())
			{
				writer.贼("wrapText", true);
			}
			if (GetIndent() != 0)
			{
				writer.谵("indent", GetIndent());
			}
			if (GetJustifyLastLine())
			{
				writer.贼("justifyLastLine", true);
			}
			if (GetShrinkToFit())
			{
				writer.贼("shrinkToFit", true);
			}
			if (GetReadingOrder() != 0)
			{
				writer.谵("readingOrder", GetReadingOrder());
			}
			writer.訧();
		}
	}

	internal void ReadProtection(ElementReader reader)
	{
		reader.谵(delegate
		{
			switch (reader.땍())
			{
			case "locked":
				if (((龺)reader).颉())
				{
					flags |= CellFormatFlags.Locked;
				}
				else
				{
					flags &= ~CellFormatFlags.Locked;
				}
				break;
			case "hidden":
				if (((龺)reader).颉())
				{
					flags |= CellFormatFlags.Hidden;
				}
				else
				{
					flags &= ~CellFormatFlags.Hidden;
				}
				break;
			default:
				((龺)reader).ReadPreserveSpace();
				break;
			}
		});
	}

	/// <summary>
	/// The element is omitted when the protection bits are exactly Locked, the default set by
	/// ReadXf. For example, Locked plus Hidden writes only hidden="1".
	/// </summary>
	internal void WriteProtection(ElementWriter writer)
	{
		if ((flags & CellFormatFlags.ProtectionMask) != CellFormatFlags.Locked)
		{
			writer.訧("protection");
			if (!GetLocked())
			{
				writer.贼("locked", false);
			}
			if (GetHidden())
			{
				writer.贼("hidden", true);
			}
			writer.訧();
		}
	}

	/// <summary>
	/// Defaults are set before the attributes are read, so absent attributes keep them. Part ids
	/// are resolved only after all attributes are read. An out-of-range xfId on a cell format falls
	/// back to the format returned by 酘().謮().酘() after 謮(tables) is called.
	/// </summary>
	internal void ReadXf(ElementReader reader)
	{
		int numberFormatId = 0;
		int fontId = 0;
		int fillId = 0;
		int borderId = 0;
		int parentId = 0;
		flags = CellFormatFlags.Locked;
		if (base.鉟().GetIsCellStyle())
		{
			flags |= CellFormatFlags.IsStyle;
		}
		SetHorizontalAlign(SpreadsheetGear.HAlign.General);
		SetVerticalAlign(SpreadsheetGear.VAlign.Bottom);
		SetTextRotation(0);
		SetIndent(0);
		SetReadingOrder(0);
		// Apply attributes are read inverted for styles: in a style xf, applyFont="0" sets
		// ApplyFont, while in a cell xf applyFont="1" sets it. WriteXf writes them back with the
		// same inversion.
		bool applyValue = !GetIsStyle();
		reader.谵(delegate
		{
			switch (reader.땍())
			{
			case "numFmtId":
				numberFormatId = ((龺)reader).陻();
				break;
			case "fontId":
				fontId = ((龺)reader).陻();
				break;
			case "fillId":
				fillId = ((龺)reader).陻();
				break;
			case "borderId":
				borderId = ((龺)reader).陻();
				break;
			case "xfId":
				parentId = ((龺)reader).陻();
				break;
			case "quotePrefix":
				if (((龺)reader).颉())
				{
					flags |= CellFormatFlags.QuotePrefix;
				}
				else
				{
					flags &= ~CellFormatFlags.QuotePrefix;
				}
				break;
			case "pivotButton":
				if (((龺)reader).颉())
				{
					flags |= CellFormatFlags.PivotButton;
				}
				else
				{
					flags &= ~CellFormatFlags.PivotButton;
				}
				break;
			case "applyNumberFormat":
				if (((龺)reader).颉() == applyValue)
				{
					flags |= CellFormatFlags.ApplyNumberFormat;
				}
				else
				{
					flags &= ~CellFormatFlags.ApplyNumberFormat;
				}
				break;
			case "applyFont":
				if (((龺)reader).颉() == applyValue)
				{
					flags |= CellFormatFlags.ApplyFont;
				}
				else
				{
					flags &= ~CellFormatFlags.ApplyFont;
				}
				break;
			case "applyFill":
				if (((龺)reader).颉() == applyValue)
				{
					flags |= CellFormatFlags.ApplyFill;
				}
				else
				{
					flags &= ~CellFormatFlags.ApplyFill;
				}
				break;
			case "applyBorder":
				if (((龺)reader).颉() == applyValue)
				{
					flags |= CellFormatFlags.ApplyBorder;
				}
				else
				{
					flags &= ~CellFormatFlags.ApplyBorder;
				}
				break;
			case "applyAlignment":
				if (((龺)reader).颉() == applyValue)
				{
					flags |= CellFormatFlags.ApplyAlignment;
				}
				else
				{
					flags &= ~CellFormatFlags.ApplyAlignment;
				}
				break;
			case "applyProtection":
				if (((龺)reader).颉() == applyValue)
				{
					flags |= CellFormatFlags.ApplyProtection;
				}
				else
				{
					flags &= ~CellFormatFlags.ApplyProtection;
				}
				break;
			default:
				((龺)reader).ReadPreserveSpace();
				break;
			}
		});
		numberFormat = base.酘().뭷().蹃(numberFormatId);
		玱 tables = reader.ꇈ().ꟲ;
		font = tables.酘.訧(fontId);
		fill = tables.贼.訧(fillId);
		border = tables.谵.訧(borderId);
		if (GetIsStyle())
		{
			parentXf = null;
		}
		else if (parentId >= 0 && parentId < tables.鑭.Count)
		{
			parentXf = tables.鑭.訧(parentId);
		}
		else
		{
			base.酘().謮(tables);
			parentXf = base.酘().謮().酘();
		}
		reader.訧(delegate
		{
			switch (reader.둆())
			{
			case "alignment":
				ReadAlignment(reader);
				break;
			case "protection":
				ReadProtection(reader);
				break;
			case "extLst":
				reader.SkipElement();
				break;
			default:
				((龺)reader).麳();
				break;
			}
		});
		base.訧();
	}

	/// <summary>
	/// Only set Apply flags produce attributes, each with applyValue. xfId is written only for cell
	/// formats, using the parent's index from 鞂().
	/// </summary>
	internal void WriteXf(ElementWriter writer)
	{
		writer.訧("xf");
		writer.谵("numFmtId", numberFormat.鞂());
		writer.谵("fontId", ((릍<鯂, 鯂.adj>)font).鞂());
		writer.谵("fillId", ((릍<骻, 骻.acy>)fill).鞂());
		writer.谵("borderId", ((릍<竢, 竢.abh>)border).鞂());
		bool applyValue = !GetIsStyle();
		if (!GetIsStyle())
		{
			writer.谵("xfId", ((릍<SharedFormula, CellFormatList>)parentXf).鞂());
		}
		if (GetQuotePrefix())
		{
			writer.贼("quotePrefix", true);
		}
		if ((flags & CellFormatFlags.PivotButton) != 0)
		{
			writer.贼("pivotButton", true);
		}
		if (GetApplyNumberFormat())
		{
			writer.贼("applyNumberFormat", applyValue);
		}
		if (GetApplyFont())
		{
			writer.贼("applyFont", applyValue);
		}
		if (GetApplyFill())
		{
			writer.贼("applyFill", applyValue);
		}
		if (GetApplyBorder())
		{
			writer.贼("applyBorder", applyValue);
		}
		if (GetApplyAlignment())
		{
			writer.贼("applyAlignment", applyValue);
		}
		if (GetApplyProtection())
		{
			writer.贼("applyProtection", applyValue);
		}
		WriteAlignment(writer);
		WriteProtection(writer);
		writer.訧();
	}

	/// <summary>
	/// Calls 謮 on each non-null part and on the parent, then nulls all references, including the
	/// number format, which gets no 謮 call.
	/// </summary>
	internal override void 捁()
	{
		if (font != null)
		{
			((릍<鯂, 鯂.adj>)font).謮();
		}
		if (border != null)
		{
			((릍<竢, 竢.abh>)border).謮();
		}
		if (fill != null)
		{
			((릍<骻, 骻.acy>)fill).謮();
		}
		if (parentXf != null)
		{
			((릍<SharedFormula, CellFormatList>)parentXf).謮();
		}
		font = null;
		border = null;
		fill = null;
		numberFormat = null;
		parentXf = null;
	}

	internal void SetBorderLine(SpreadsheetGear.BordersIndex index, 秛 line)
	{
		竢.abh borders = base.酘().갎();
		竢 copy = borders.蹃(border);
		copy.訧(index, line);
		border = borders.谵(copy);
	}

	/// <summary>
	/// groupCount is taken before font, fill and border may add extension entries for xfIndex. The
	/// record fields are written in the order Load reads them, and the stream position from 謮 is
	/// returned for the next record.
	/// </summary>
	private uint WriteXfRecord(疿 writer, uint position, ref ExtensionSet extensions, int xfIndex)
	{
		int groupCount = extensions.GetGroupCount();
		font.訧(this, ref extensions, xfIndex);
		fill.訧(this, ref extensions, xfIndex);
		border.訧(this, ref extensions, xfIndex);
		writer.謮(疿.RecordId.譒);
		writer.訧(font);
		((璸)writer).贼(numberFormat.鞂());
		int protection = 0;
		int alignment = 0;
		int indentFlags = 0;
		int borderLines = 0;
		int borderColors = 0;
		uint moreBorders = 0u;
		int fillColors = 0;
		if (GetLocked())
		{
			protection |= 1;
		}
		if (GetHidden())
		{
			protection |= 2;
		}
		if (GetIsStyle())
		{
			// A style writes IsStyle plus all twelve parent-index bits set. A cell format puts its
			// parent's record index in bits 4–15.
			protection |= 0xFFF4;
		}
		else
		{
			int parentIndex = ((릍<SharedFormula, CellFormatList>)parentXf).鞂();
			protection |= parentIndex << 4;
		}
		if (GetQuotePrefix())
		{
			protection |= 8;
		}
		alignment |= horizontalAlign | (verticalAlign << 4) | (textRotation << 8);
		if (GetWrapText())
		{
			alignment |= 8;
		}
		if (GetJustifyLastLine())
		{
			alignment |= 128;
		}
		// Indents above 15 do not fit the four-bit field, so the record holds 15 and an Indent
		// extension carries the real value.
		int indentValue = indent;
		if (indentValue > 15)
		{
			extensions.Add(this, xfIndex, new FormatExtension(ExtensionKind.Indent, indentValue));
			indentValue = 15;
		}
		indentFlags |= indentValue | (readingOrder << 6);
		if (GetShrinkToFit())
		{
			indentFlags |= 16;
		}
		if (GetApplyNumberFormat())
		{
			indentFlags |= 1024;
		}
		if (GetApplyFont())
		{
			indentFlags |= 2048;
		}
		if (GetApplyAlignment())
		{
			indentFlags |= 4096;
		}
		if (GetApplyBorder())
		{
			indentFlags |= 8192;
		}
		if (GetApplyFill())
		{
			indentFlags |= 16384;
		}
		if (GetApplyProtection())
		{
			indentFlags |= 32768;
		}
		if ((flags & CellFormatFlags.PivotButton) != 0)
		{
			fillColors |= 16384;
		}
		border.訧(ref borderLines, ref borderColors, ref moreBorders);
		SpreadsheetGear.Pattern pattern = fill.鞂();
		int foreground;
		int background;
		// Patterns 19 and 20 are written as Solid, with the foreground taken from 颉().訧() and
		// background 65. For other patterns, color indices of 64 or more are clamped: for Solid,
		// foreground becomes 65 and background 64; otherwise the reverse.
		if ((uint)((int)pattern - 19) <= 1u)
		{
			pattern = SpreadsheetGear.Pattern.Solid;
			foreground = fill.颉().訧();
			background = 65;
		}
		else
		{
			foreground = fill.陻().訧(base.酘(), pattern != SpreadsheetGear.Pattern.Solid);
			background = fill.镴().訧(base.酘(), false);
			if (骻.谵(pattern))
			{
				쟯.訧(ref foreground, ref background);
			}
			if (foreground >= 64)
			{
				foreground = ((pattern != SpreadsheetGear.Pattern.Solid) ? 64 : 65);
			}
			if (background >= 64)
			{
				background = ((pattern != SpreadsheetGear.Pattern.Solid) ? 65 : 64);
			}
		}
		moreBorders |= (uint)(int)pattern << 26;
		// Bit 25 of moreBorders is set when this call added an extension group for a cell format.
		if (extensions.GetGroupCount() != groupCount && !GetIsStyle())
		{
			moreBorders |= 33554432u;
		}
		fillColors |= foreground | (background << 7);
		((璸)writer).贼(protection);
		((璸)writer).贼(alignment);
		((璸)writer).贼(indentFlags);
		((璸)writer).贼(borderLines);
		((璸)writer).贼(borderColors);
		((璸)writer).訧(moreBorders);
		((璸)writer).贼(fillColors);
		position = ((璸)writer).謮(position);
		writer.谵();
		return position;
	}

	internal ᾗ GetCacheKey()
	{
		return cacheKey;
	}

	internal void SetCacheKey(ᾗ value)
	{
		cacheKey = value;
	}

	internal SharedFormula GetParentXf()
	{
		return parentXf;
	}

	/// <summary>
	/// True only when parentXf is parent and this format sets no Apply flag that the parent lacks.
	/// </summary>
	internal bool IsInheritedFrom(SharedFormula parent)
	{
		if ((object)parentXf != (object)parent || GetInheritedFlags(parent) != flags)
		{
			return false;
		}
		return true;
	}

	/// <summary>
	/// Keeps every non-Apply bit and only those Apply bits set in both. For example,
	/// ApplyFont|ApplyFill on this with ApplyFont on parent yields ApplyFont.
	/// </summary>
	internal CellFormatFlags GetInheritedFlags(SharedFormula parent)
	{
		return (flags & ~CellFormatFlags.ApplyMask) | (flags & (parent.flags & CellFormatFlags.ApplyMask));
	}

	/// <summary>
	/// The parent swap is 轊/謮-paired and inheritance is forced. If an equal format already exists
	/// in the list, the delegate replaces every reference to this with it, adding a 轊 for each
	/// replacement, and this format then releases its parts. Otherwise the count read at the start
	/// is handed back.
	/// </summary>
	internal void ChangeParent(SharedFormula parent)
	{
		uint referenceCount = base.贼();
		((릍<SharedFormula, CellFormatList>)parentXf).謮();
		parentXf = parent;
		((릍<SharedFormula, CellFormatList>)parent).轊();
		InheritFromParent(true);
		SharedFormula existing = base.鉟()[this];
		if (existing != null)
		{
			base.鉟().鉟().訧(new aif(delegate(ref SharedFormula xf)
			{
				if ((object)xf == (object)this)
				{
					xf = existing;
					((릍<SharedFormula, CellFormatList>)existing).轊();
				}
			}));
			捁();
		}
		else
		{
			base.訧(referenceCount);
		}
	}

	/// <summary>
	/// Unlike ChangeParent, this sets the parent without 轊/謮 calls and only trims the flags with
	/// GetInheritedFlags.
	/// </summary>
	internal void SetParentXf(SharedFormula parent)
	{
		parentXf = parent;
		flags = GetInheritedFlags(parent);
	}

	/// <summary>
	/// parentXf must be set, so this is only valid for cell formats.
	/// </summary>
	internal ᾗ GetParentCacheKey()
	{
		return parentXf.GetCacheKey();
	}
}
