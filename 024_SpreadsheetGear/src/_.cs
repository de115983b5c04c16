/*
 * Serializes one worksheet into a sequence of records through a 疿 writer; in this code a record is
 * started with writer.謮(RecordId), filled with fields, and finished with a parameterless
 * writer.谵(). 謮(疿) writes sheet-wide settings first, then walks rows 0–65535 emitting row headers
 * and cell records, then drawing, window, pane, selection and protection records, then trailing
 * collections, the watch-list record from 訧(疿), and 퀃(). The private 訧(iterator, ...) helper grows
 * a rectangle of cells that hold the same formula object. It stores that rectangle in the
 * per-column runs array, so later cells inside it write only a reference to the anchor cell. Chart
 * sheets take a separate path and skip the cell table.
 */
using System;
using SpreadsheetGear;
using SpreadsheetGear.Advanced.Cells;

internal partial class 澕 : 緷, IWorksheet, ISheet, IPrintable, IFactoryChild, IValues, IWorksheetWindowInfos, 뮛, ITab, ꔁ<澕>, 䪙.ShapeImpl.ShapeCollection.fh
{
	/// <summary>
	/// The record order is fixed: calculation settings, context values, the default row, sheet
	/// flags, bounds, the cell table, drawings, window and pane records, protection and trailing
	/// collections.
	/// </summary>
	internal void 謮(疿 writer)
	{
		鲥();
		// There is one entry per column, capped at 256 because the cell loop only handles value
		// cells in columns 0–255. Field 謮 holds the last row covered by a shared rectangle, 訧 and
		// 贼 hold its anchor row and column, and 谵 holds the cursor position that cursor.訧 uses in
		// that column.
		CellRunState[] runs = new CellRunState[Math.Min(dpz.Length, 256)];
		for (int i = 0; i < runs.Length; i++)
		{
			// -1 means no rectangle yet, so the test runs[column].謮 < row holds on row 0.
			runs[i].謮 = -1;
		}
		// Chart sheets hand the whole body to 骗().訧 and write none of the records below.
		if (Type == SheetType.Chart)
		{
			骗().訧(writer, false);
			return;
		}
		NameBuilderContext.aiq calculation = dpv.ꋏ();
		ColumnGroupSet columnGroups = dou;
		SheetContext context = 슨();
		隟 formulaWriter = base.訧();
		// Each calculation setting is its own small record. The (int)(short) casts keep only the
		// low 16 bits, so 70000 is written as 4464.
		writer.謮(疿.RecordId.鮞);
		writer.贼((int)(short)calculation.謮);
		writer.谵();
		writer.謮(疿.RecordId.骗);
		writer.贼(calculation.訧());
		writer.谵();
		writer.謮(疿.RecordId.㽌);
		writer.贼((int)(short)calculation.轊);
		writer.谵();
		writer.謮((疿.RecordId)17);
		writer.訧(calculation.谵);
		writer.谵();
		writer.謮(疿.RecordId.넱);
		writer.訧(calculation.蹃);
		writer.谵();
		writer.謮(疿.RecordId.䕶);
		writer.訧(calculation.gki);
		writer.谵();
		writer.謮(疿.RecordId.㠛);
		writer.訧(context.ebg);
		writer.谵();
		writer.謮(疿.RecordId.㜔);
		writer.訧(context.ebf);
		writer.谵();
		writer.謮(疿.RecordId.쯧);
		writer.訧(context.eat);
		writer.谵();
		writer.謮(疿.RecordId.쳮);
		dnt.訧(writer);
		writer.谵();
		// In the default-row record, flags 贼, 謮, 蹃 and 轊 map to bits 1, 2, 4 and 8, followed by
		// the default height.
		writer.謮(疿.RecordId.긜);
		int flags = 0;
		RowFlags rowFlags = (RowFlags)dny.颉();
		if ((rowFlags & RowFlags.贼) != 0)
		{
			flags = 1;
		}
		if ((rowFlags & RowFlags.謮) != 0)
		{
			flags |= 2;
		}
		if ((rowFlags & RowFlags.蹃) != 0)
		{
			flags |= 4;
		}
		if ((rowFlags & RowFlags.轊) != 0)
		{
			flags |= 8;
		}
		writer.贼(flags);
		writer.贼(rowHeights.颉());
		writer.谵();
		writer.謮(疿.RecordId.襄);
		// doh sets 16384 and doi sets 32768. dnj sets bit 0, the three dnt booleans set 32, 64 and
		// 128, context.eav sets 256, and columnGroups.鲥() sets 1024. With only doh and dnj set,
		// the word is 16385.
		flags = (doh ? 16384 : 0);
		if (doi)
		{
			flags |= 32768;
		}
		if (dnj)
		{
			flags |= 1;
		}
		if (dnt.dzv)
		{
			flags |= 32;
		}
		if (dnt.dzw)
		{
			flags |= 64;
		}
		if (dnt.dzx)
		{
			flags |= 128;
		}
		if (context.eav)
		{
			flags |= 256;
		}
		if (columnGroups.鲥())
		{
			flags |= 1024;
		}
		writer.贼(flags);
		writer.谵();
		dnm.訧(writer);
		dot.訧(writer);
		// context.谵 and context.贼 fill the same writer.exo buffer in turn, so each must be copied
		// into its record before the next fill. An empty buffer leaves the record with no body.
		context.谵(ref writer.exo);
		writer.謮(疿.RecordId.컼);
		if (writer.exo.鲥() != 0)
		{
			writer.謮(ref writer.exo);
		}
		writer.谵();
		context.贼(ref writer.exo);
		writer.謮(疿.RecordId.웄);
		if (writer.exo.鲥() != 0)
		{
			writer.謮(ref writer.exo);
		}
		writer.谵();
		writer.謮(疿.RecordId.췵);
		writer.訧(context.eap);
		writer.谵();
		writer.謮(疿.RecordId.舓);
		writer.訧(context.eaq);
		writer.谵();
		writer.謮(疿.RecordId.ᩐ);
		writer.謮(context.ebc);
		writer.谵();
		writer.謮(疿.RecordId.䅚);
		writer.謮(context.ꃁ);
		writer.谵();
		writer.謮(疿.RecordId.秛);
		writer.謮(context.ꇈ);
		writer.谵();
		writer.謮(疿.RecordId.颉);
		writer.謮(context.eao);
		writer.谵();
		// This record is written only when context.ebe is present.
		if (context.ebe != null)
		{
			writer.謮((疿.RecordId)77);
			writer.訧(context.ebe);
			writer.谵();
		}
		writer.謮(疿.RecordId.䮠);
		// The ushort cast writes ebd as an unsigned 16-bit value.
		writer.贼((int)(ushort)(int)context.ebd);
		writer.贼(context.ꋏ);
		writer.贼(context.eau);
		writer.贼((int)context.eax);
		writer.贼((int)context.eaw);
		writer.贼((int)context.ean);
		writer.贼((int)context.ebh);
		writer.贼((int)context.龺);
		writer.謮(context.ebb);
		writer.謮(context.eaz);
		writer.贼((int)context.eas);
		writer.谵();
		// Each of these three records carries only true and is omitted when its condition is
		// false.
		if (ᱞ())
		{
			writer.謮(疿.RecordId.㤢);
			writer.訧(true);
			writer.谵();
		}
		if (dpo())
		{
			writer.謮(疿.RecordId.䢋);
			writer.訧(true);
			writer.谵();
		}
		if (ᩐ())
		{
			writer.謮((疿.RecordId)99);
			writer.訧(true);
			writer.谵();
		}
		// Written only when dms exists, dms.谵() holds and the value is nonzero.
		if (dms != null && dms.谵())
		{
			ushort value = dms.蹃();
			if (value != 0)
			{
				writer.謮(疿.RecordId.ㇱ);
				writer.贼((int)value);
				writer.谵();
			}
		}
		writer.謮(疿.RecordId.꼣);
		writer.贼(8);
		writer.谵();
		訧((ElementWriter)null, writer);
		dmo?.谵(writer);
		writer.謮(疿.RecordId.눸);
		CellIndex usedRange = dor;
		// If dor fails 遑(), an empty default range is used. If usedRange.謮(ref dor) is false,
		// writer.eyy is set. Last row and last column are written one past the end, so rows 3–10
		// give 3 and 11.
		if (!usedRange.遑())
		{
			usedRange = default(CellIndex);
		}
		if (!usedRange.謮(ref dor))
		{
			writer.eyy = true;
		}
		CellIndex rowRange = doo;
		if (!rowRange.遑())
		{
			rowRange = default(CellIndex);
		}
		writer.轊(usedRange.陻());
		writer.轊(usedRange.镴() + 1);
		writer.遑(usedRange.麳());
		writer.遑(usedRange.鶬() + 1);
		writer.遑(0);
		writer.谵();
		璸.abb rkValue = default(璸.abb);
		璸.abb nextRkValue = default(璸.abb);
		// Masking with 0xFEFF clears bit 256, so that bit alone never forces a row header; for
		// example 0x0105 becomes 0x0005. The same mask is applied to each row below.
		RowFlags defaultRowFlags = (RowFlags)(ushort)((ushort)dny.颉() & 0xFEFF);
		int firstColumn = usedRange.麳();
		int lastUsedColumn = usedRange.鶬();
		糰.CellCursor cursor = default(糰.CellCursor);
		糰.CellIterator iterator = 糰.CellIterator.鑭();
		int nextRowBlock = rowRange.陻();
		int nextRowSpan = nextRowBlock;
		int spanFirst = 1;
		int spanLast = 0;
		쒶 columnRuns = default(쒶);
		// columnRuns covers columns up to 16383 and is refreshed by the 訧 overload whenever row
		// reaches nextRowSpan.
		columnRuns.訧(false, 16383);
		// nextRowBlock and nextRowSpan are lookahead boundaries, so the column span and columnRuns
		// are recomputed only when row reaches them. spanFirst 1 and spanLast 0 start as an empty
		// span.
		for (int row = 0; row < 65536; row++)
		{
			if (row >= nextRowBlock)
			{
				訧(ref firstColumn, ref lastUsedColumn, ref nextRowBlock, ref spanFirst, ref spanLast, row);
			}
			if (row >= nextRowSpan)
			{
				訧(firstColumn, lastUsedColumn, ref nextRowSpan, ref columnRuns, row);
			}
			int column = spanFirst;
			int lastColumn = spanLast;
			int height = rowHeights.鮞(row);
			rowFlags = (RowFlags)(ushort)((ushort)dny.鮞(row) & 0xFEFF);
			SharedFormula rowFormat = dob.鑭(row);
			if (rowFormat != null)
			{
				// A format index above 4095 can't fit the 12-bit field written below, so the
				// format is dropped. It is also dropped for a row with no cells whose format is
				// dng.颉() while dng.遑() holds.
				if (((릍<SharedFormula, SharedFormula.ait>)rowFormat).鞂() > 4095 || (column > lastColumn && (object)rowFormat == (object)dng.颉() && dng.遑()))
				{
					rowFormat = null;
				}
			}
			// A header is written when the row has cells, a custom height (flag 贼 with a
			// non-default height), non-default flags, or a format. Otherwise the else branch jumps
			// ahead.
			if (column <= lastColumn || ((rowFlags & RowFlags.贼) != 0 && height != rowHeights.颉()) || rowFlags != defaultRowFlags || rowFormat != null)
			{
				writer.謮(疿.RecordId.䍨);
				writer.贼(row);
				if (column <= lastColumn)
				{
					writer.贼(column);
					writer.贼(lastColumn + 1);
				}
				else
				{
					writer.贼(0);
					writer.贼(0);
				}
				writer.贼(height);
				writer.轊(0);
				// The low three flag bits are copied and 0x100 is always set. 谵, 謮 and 贼 add 0x10,
				// 0x20 and 0x40, and a format adds 0x80.
				flags = ((ushort)rowFlags & 7) | 0x100;
				if ((rowFlags & RowFlags.谵) != 0)
				{
					flags |= 0x10;
				}
				if ((rowFlags & RowFlags.謮) != 0)
				{
					flags |= 0x20;
				}
				if ((rowFlags & RowFlags.贼) != 0)
				{
					flags |= 0x40;
				}
				if (rowFormat != null)
				{
					flags |= 0x80;
				}
				writer.贼(flags);
				// The second word is the format index, or 15 when there is none; 蹃 adds 4096 and 轊
				// adds 8192. Format 20 with 蹃 gives 4116.
				flags = ((rowFormat != null) ? ((릍<SharedFormula, SharedFormula.ait>)rowFormat).鞂() : 15);
				if ((rowFlags & RowFlags.蹃) != 0)
				{
					flags |= 4096;
				}
				if ((rowFlags & RowFlags.轊) != 0)
				{
					flags |= 8192;
				}
				writer.贼(flags);
				writer.谵();
				SharedFormula cellFormat = null;
				for (; column <= lastColumn; column++)
				{
					int runEnd;
					// Columns at or beyond runs.Length never enter the value branch and fall
					// through to the format-only path.
					if (column < runs.Length)
					{
						糰 block = dpz[column];
						cursor.訧(block, ref runs[column].谵, row);
						// CellKind.蹃 means no value here, so the cell falls through to the
						// format-only path.
						if (cursor.贼 != 糰.CellKind.蹃)
						{
							cellFormat = 陻(row, column);
							炜.駘 values = writer.exq;
							// The cell value is loaded into writer.exq, which the value branches
							// read back through values.
							block.fbq.cfm[cursor.fcc].訧(block, row, (炜.䑯)values, false);
							if (cursor.贼 == 糰.CellKind.謮)
							{
								// A formula record is laid out as row, column, format, a
								// cached-result slot, flags and then the formula body.
								iterator.訧(block, ref cursor);
								writer.謮(疿.RecordId.죒);
								writer.贼(row);
								writer.贼(column);
								writer.訧(cellFormat);
								bool hasString = false;
								// The cached result is written per kind. Only the 谵 kind sets
								// hasString, which adds a string record after the formula.
								switch (iterator.죒())
								{
								case CellValueKind.謮:
									writer.謮(iterator.송());
									break;
								case CellValueKind.訧:
									writer.谵(8);
									break;
								case CellValueKind.谵:
									writer.谵(6);
									writer.贼(65535);
									hasString = true;
									break;
								case CellValueKind.轊:
									writer.酘(3);
									writer.谵(5);
									writer.贼(65535);
									break;
								case CellValueKind.贼:
									writer.贼(1);
									writer.酘(iterator.띛() ? 1 : 0);
									writer.谵(3);
									writer.贼(65535);
									break;
								default:
									writer.贼(2);
									writer.酘((int)訧(iterator.롢()));
									writer.谵(3);
									writer.贼(65535);
									break;
								}
								flags = 0;
								炜.䞄 formula = iterator.谵();
								// Bit 1 comes from either test; the non-short-circuit | evaluates
								// both calls. Bit 2 comes from iterator.陻().
								if (iterator.谵().鑭() | iterator.鍦().괕())
								{
									flags = 1;
								}
								if (iterator.陻())
								{
									flags |= 2;
								}
								炜.䞄.xn formulaKind = formula.蠽();
								// Formulas that 炜.䞄.訧 does not flag may be shared. A cell outside
								// any recorded rectangle asks the helper for one with at least 6
								// cells and at most 255.
								if (!炜.䞄.訧(formulaKind))
								{
									炜.䅚.贼 tokens;
									炜.䅚.贼 extraTokens;
									if (runs[column].謮 < row)
									{
										int sharedLastRow;
										int sharedLastColumn;
										if (!formula.訧(row, column) && !(dpx.dib & ((炜.䑯)values).馐()) && 訧(iterator, row, column, 65535, out sharedLastRow, out sharedLastColumn, runs, row, 6, 255))
										{
											if (sharedLastColumn > 255)
											{
												sharedLastColumn = 255;
											}
											// The anchor writes flag 8 plus a reference to itself.
											// A second record then gives the rectangle bounds, the
											// cell count (rows 10–14 by columns 2–3 give 5 × 2 =
											// 10) and the tokens once.
											writer.贼(flags | 8);
											writer.谵(4);
											writer.贼(5);
											writer.酘(1);
											writer.贼(row);
											writer.贼(column);
											writer.谵();
											writer.謮(疿.RecordId.䶮);
											writer.贼(row);
											writer.贼(sharedLastRow);
											writer.酘(column);
											writer.酘(sharedLastColumn);
											writer.谵(1);
											int cellCount = (sharedLastRow - row + 1) * (sharedLastColumn - column + 1);
											writer.酘(cellCount);
											formulaWriter.訧(iterator, true, out tokens, out extraTokens);
											writer.贼(tokens.訧());
											writer.訧(tokens.謮(), 0, tokens.訧());
											if (extraTokens.訧() != 0)
											{
												writer.訧(extraTokens.謮(), 0, extraTokens.訧());
											}
										}
										else
										{
											// Not shared: the tokens are written in full, followed
											// by any extra tokens.
											writer.贼(flags);
											writer.谵(4);
											formulaWriter.訧(iterator, false, out tokens, out extraTokens);
											writer.贼(tokens.訧());
											writer.訧(tokens.謮(), 0, tokens.訧());
											if (extraTokens.訧() != 0)
											{
												writer.訧(extraTokens.謮(), 0, extraTokens.訧());
											}
										}
									}
									else
									{
										// Inside a rectangle already recorded, the cell writes
										// flag 8 and the anchor row and column saved in runs
										// instead of tokens.
										writer.贼(flags | 8);
										writer.谵(4);
										writer.贼(5);
										writer.酘(1);
										writer.贼(runs[column].訧);
										writer.贼((int)runs[column].贼);
									}
								}
								else
								{
									// Array and table formulas take their range from formula.蘯().
									// When offsetAnchor is set, the 陻() and 麳() coordinates are
									// each raised by one before use.
									bool offsetAnchor = (formulaKind & 炜.䞄.xn.謮) != 0;
									bool isArray = (formulaKind & 炜.䞄.xn.訧) != 0;
									writer.贼(flags);
									writer.谵(4);
									CellIndex formulaRange = formula.蘯();
									if (formulaRange.蹃())
									{
										if (offsetAnchor)
										{
											int edge = formulaRange.陻();
											formulaRange.贼(edge + 1);
											edge = formulaRange.麳();
											formulaRange.轊(edge + 1);
										}
										writer.贼(5);
										writer.酘(isArray ? 1 : 2);
										writer.贼(formulaRange.陻());
										writer.贼(formulaRange.麳());
										// Only the cell at the range's 陻()/麳() corner follows its
										// own record with the array or table record. Other cells
										// keep just the reference.
										if (iterator.ꏖ() == formulaRange.陻() && iterator.ꇈ() == formulaRange.麳())
										{
											writer.谵();
											if (isArray)
											{
												writer.謮(疿.RecordId.贼);
												writer.贼(formulaRange.陻());
												writer.贼(formulaRange.镴());
												writer.酘(formulaRange.麳());
												writer.酘(formulaRange.鶬());
												flags = 0;
												if (formula.鑭())
												{
													flags = 1;
												}
												if (iterator.鞂())
												{
													flags |= 2;
												}
												writer.贼(flags);
												writer.谵(4);
												炜.䅚.贼 arrayTokens;
												炜.䅚.贼 arrayExtraTokens;
												formulaWriter.訧(iterator, false, out arrayTokens, out arrayExtraTokens);
												writer.贼(arrayTokens.訧());
												writer.訧(arrayTokens.謮(), 0, arrayTokens.訧());
												if (arrayExtraTokens.訧() != 0)
												{
													writer.訧(arrayExtraTokens.謮(), 0, arrayExtraTokens.訧());
												}
											}
											else
											{
												writer.謮(疿.RecordId.疿);
												writer.贼(formulaRange.陻());
												writer.贼(formulaRange.镴());
												writer.酘(formulaRange.麳());
												writer.酘(formulaRange.鶬());
												炜.鎮 table = (炜.鎮)(object)formula;
												흘 input = table.遑();
												flags = 0;
												if (formula.鑭())
												{
													flags = 1;
												}
												if (iterator.陻())
												{
													flags |= 2;
												}
												// Table flags: 謮 gives 12, otherwise 贼 gives 4, eso
												// adds 16 and esp adds 32. When eso or esp is set,
												// that input is written as 65535, 65535.
												if (table.謮())
												{
													flags |= 12;
												}
												else if (table.贼())
												{
													flags |= 4;
												}
												if (table.eso)
												{
													flags |= 16;
												}
												if (table.esp)
												{
													flags |= 32;
												}
												writer.贼(flags);
												if (!table.eso)
												{
													writer.贼(input.谵());
													writer.贼(input.酘());
												}
												else
												{
													writer.贼(65535);
													writer.贼(65535);
												}
												input = table.轊();
												if (!table.esp)
												{
													writer.贼(input.谵());
													writer.贼(input.酘());
												}
												else
												{
													writer.贼(65535);
													writer.贼(65535);
												}
											}
										}
									}
									else
									{
										// A range failing 蹃() gets a fixed body built around the
										// ValueError.NA code.
										writer.贼(2);
										writer.酘(28);
										writer.酘((int)訧(ValueError.NA));
									}
								}
								if (hasString)
								{
									// The formula record is closed first because the cached string
									// needs its own record right after it.
									writer.谵();
									writer.謮(疿.RecordId.勑);
									ᲂ text;
									iterator.謮(out text);
									writer.訧(ref text);
								}
							}
							else
							{
								switch (values.遑())
								{
								case 炜.鯦.謮:
									// Numbers accepted by rkValue.訧 use a compact form. If the
									// next column holds another compact number, record 189 lists
									// row, first column, format/value pairs and the last column.
									// For example, compact values in columns 3–5 with column 6 not
									// compact give three pairs and last column 5.
									if (rkValue.訧(((炜.䑯)values).鞂()))
									{
										bool multiple = false;
										if (column < lastColumn && column + 1 < runs.Length)
										{
											block = dpz[column + 1];
											cursor.訧(block, ref runs[column + 1].谵, row);
											multiple = cursor.贼 == 0 && nextRkValue.訧(block.fbr.cey[cursor.fcb]);
										}
										if (multiple)
										{
											writer.謮((疿.RecordId)189);
											writer.贼(row);
											writer.贼(column);
											column++;
											bool last = false;
											while (true)
											{
												writer.訧(cellFormat);
												writer.訧(ref rkValue);
												if (last)
												{
													break;
												}
												rkValue = nextRkValue;
												cellFormat = 陻(row, column);
												last = true;
												if (column < lastColumn && column + 1 < runs.Length)
												{
													block = dpz[column + 1];
													cursor.訧(block, ref runs[column + 1].谵, row);
													if (cursor.贼 == 0 && nextRkValue.訧(block.fbr.cey[cursor.fcb]))
													{
														column++;
														last = false;
													}
												}
											}
											writer.贼(column);
										}
										else
										{
											writer.謮(疿.RecordId.䉡);
											writer.贼(row);
											writer.贼(column);
											writer.訧(cellFormat);
											writer.訧(ref rkValue);
										}
									}
									else
									{
										// Numbers that don't fit the compact form get record 515
										// with the full value.
										writer.謮((疿.RecordId)515);
										writer.贼(row);
										writer.贼(column);
										writer.訧(cellFormat);
										writer.謮(ref rkValue);
									}
									break;
								case 炜.鯦.谵:
									writer.謮((疿.RecordId)253);
									writer.贼(row);
									writer.贼(column);
									writer.訧(cellFormat);
									// The field is the uint returned by writer.訧 for this block's
									// string entry.
									writer.訧((uint)writer.訧(block.fbu.cey[cursor.fcb]));
									break;
								default:
									writer.謮(疿.RecordId.鞂);
									writer.贼(row);
									writer.贼(column);
									writer.訧(cellFormat);
									// 鲥() on the value picks a boolean (1 or 0, then 0) over an
									// error code (then 1).
									if (((炜.䑯)writer.exq).鲥())
									{
										writer.酘(((炜.䑯)writer.exq).颉() ? 1 : 0);
										writer.酘(0);
									}
									else
									{
										writer.酘((int)訧(((炜.䑯)writer.exq).ꋏ()));
										writer.酘(1);
									}
									break;
								}
							}
							writer.谵();
							continue;
						}
					}
					// Null means no format here, and runEnd tells how far to skip. Setting column
					// to runEnd lets the loop's increment resume after the skipped run.
					cellFormat = 訧(row, column, out runEnd, ref columnRuns);
					if (cellFormat != null)
					{
						if (lastColumn < runEnd)
						{
							runEnd = lastColumn;
						}
						SharedFormula nextFormat = null;
						int nextRunEnd;
						// Record 190 is used when the run covers several columns, or when the next
						// column has a format and 鑭 is false for it. For example, a run over 2–4,
						// column 5 with another format, and 鑭 true at 6 gives formats for 2–5 and
						// last column 5.
						if ((runEnd < lastColumn && !鑭(row, runEnd + 1) && (nextFormat = 謮(row, runEnd + 1, out nextRunEnd)) != null) || column < runEnd)
						{
							writer.謮((疿.RecordId)190);
							writer.贼(row);
							writer.贼(column);
							for (; column <= runEnd; column++)
							{
								writer.訧(cellFormat);
							}
							while (nextFormat != null)
							{
								writer.訧(nextFormat);
								column++;
								if (column > lastColumn || 鑭(row, column))
								{
									break;
								}
								nextFormat = 謮(row, column, out nextRunEnd);
							}
							writer.贼(--column);
						}
						else
						{
							writer.謮(疿.RecordId.鍦);
							writer.贼(row);
							writer.贼(column);
							writer.訧(cellFormat);
						}
						writer.谵();
					}
					else
					{
						column = runEnd;
					}
				}
			}
			else
			{
				// Row moves to one before the boundary that ScrollSpeed.訧 derives from
				// nextRowBlock and the next positions from dob, dny and rowHeights. The loop
				// increment then lands on that boundary.
				row = ScrollSpeed.訧(nextRowBlock, dob.鉟(row), dny.鞂(row), rowHeights.鞂(row)) - 1;
			}
		}
		if (doc != null && doc.骗() != 0)
		{
			writer.謮((疿.RecordId)236);
			䪙.ShapeImpl.ShapeCollection.ex.訧(doc, writer.颉());
			桤 shapes = columnGroups.ehm;
			if (shapes != null)
			{
				int shapeCount = shapes.鞂();
				䪙.ShapeImpl selectedShape = null;
				int selectedCount = 0;
				// Counts the shapes whose ClientType is 䪙.鞂.谵. The last match is written first,
				// then every match in order. The length field is 12 + 4 per id, so 3 shapes give
				// 24.
				for (int j = 0; j < shapeCount; j++)
				{
					䪙.ShapeImpl shape = shapes.訧(j);
					if (shape.ClientType == 䪙.鞂.谵)
					{
						selectedCount++;
						selectedShape = shape;
					}
				}
				if (selectedCount > 0)
				{
					writer.謮((疿.RecordId)237);
					writer.訧(4044947456u);
					writer.轊(12 + selectedCount * 4);
					writer.轊(selectedCount);
					writer.谵(4);
					writer.轊(selectedShape.MsoID);
					for (int k = 0; k < shapeCount; k++)
					{
						䪙.ShapeImpl shape = shapes.訧(k);
						if (shape.ClientType == 䪙.鞂.谵)
						{
							writer.轊(shape.MsoID);
						}
					}
					writer.谵();
				}
			}
		}
		if (dod != null && dod.骗() != 0)
		{
			writer.謮(疿.RecordId.Ẑ);
			writer.贼(2150);
			writer.谵(10);
			writer.酘(1);
			writer.谵(1);
			// This record has no closing 谵() here.
			䪙.ShapeImpl.ShapeCollection.ex.訧(dod, writer.鞂());
		}
		writer.謮(疿.RecordId.蔨);
		ColumnGroupSet.ColumnFlags columnFlags = columnGroups.ehb;
		// If dpx.dke.鞂() equals this sheet's Index, flags 鍦 and 鑭 are added.
		if (dpx.dke.鞂() == Index)
		{
			columnFlags |= ColumnGroupSet.ColumnFlags.鍦 | ColumnGroupSet.ColumnFlags.鑭;
		}
		writer.贼((int)(ushort)columnFlags);
		writer.贼(Math.Min(columnGroups.鑭(), 65535));
		writer.贼(Math.Min(columnGroups.镴(), 255));
		// Counts are clamped to 65535 and 255, and ehc is replaced by 64 when ꃁ() holds.
		writer.贼(columnGroups.ꃁ() ? 64 : columnGroups.ehc);
		writer.谵(2);
		writer.贼((int)columnGroups.ehd);
		writer.贼((int)columnGroups.ehn);
		writer.谵(4);
		writer.谵();
		// ehn is written over 100 only when it is neither 0 nor 100.
		if (columnGroups.ehn != 0 && columnGroups.ehn != 100)
		{
			writer.謮(疿.RecordId.䦒);
			writer.贼((int)columnGroups.ehn);
			writer.贼(100);
			writer.谵();
		}
		int paneCount = columnGroups.Count;
		// The split record is skipped for a single pane. Its sizes are clamped to 32000 and its
		// cell position to 65535/255.
		if (paneCount != 1)
		{
			writer.謮((疿.RecordId)65);
			writer.贼(Math.Min(32000, columnGroups.ehe.谵));
			writer.贼(Math.Min(32000, columnGroups.ehe.贼));
			writer.贼(Math.Min(columnGroups.ehe.訧(), 65535));
			writer.贼(Math.Min(columnGroups.ehe.謮(), 255));
			writer.贼((int)columnGroups.eha.贼());
			writer.谵();
		}
		for (int l = 0; l < paneCount; l++)
		{
			ColumnGroupSet.ColumnSpanKey pane = columnGroups.蹃(l);
			ColumnGroupSet.ColumnSpanInfo selection = columnGroups.贼(pane);
			writer.謮(疿.RecordId.䪙);
			writer.酘((int)pane);
			CellAddress address = selection.轊();
			writer.贼(Math.Min(address.Row, 65535));
			writer.贼(Math.Min(address.Column, 255));
			writer.贼(selection.蹃());
			address = selection.谵();
			writer.贼(address.䪙());
			for (int m = 0; m < address.䪙(); m++)
			{
				CellIndex range = address.谵(m);
				int rangeFirstRow = Math.Min(range.陻(), 65535);
				int rangeLastRow = Math.Min(range.镴(), 65535);
				// A range covering rows 0–65535 is written as 0–16383; other rows and columns are
				// clamped to 65535 and 255.
				if (rangeFirstRow == 0 && rangeLastRow == 65535)
				{
					rangeLastRow = 16383;
				}
				writer.贼(rangeFirstRow);
				writer.贼(rangeLastRow);
				writer.酘(Math.Min(range.麳(), 255));
				writer.酘(Math.Min(range.鶬(), 255));
			}
			writer.谵();
		}
		bool protectedSheet = (쟋() & SheetProtectionFlags.謮) != 0;
		// Written when dnl or protection flag 謮 is set. Protected sheets write 0 instead of
		// sheetIndex.颉().
		if (dnl || protectedSheet)
		{
			writer.謮(疿.RecordId.凊);
			writer.贼(protectedSheet ? 0 : sheetIndex.颉());
			writer.谵();
		}
		dnp.訧(writer);
		dni.訧(writer);
		dnh.訧(writer);
		dov.訧(writer);
		// Scenario state is written only when non-empty.
		if (scenarioState.鲥() != 0)
		{
			writer.謮(疿.RecordId.遵);
			writer.謮(ref scenarioState);
			writer.谵();
		}
		訧(writer);
		퀃().訧(writer);
	}

	internal void 訧(疿 writer)
	{
		// The watch-list record is skipped when either 鉟() or 镴() reports true. Otherwise it holds
		// the fixed header fields and the count from cellWatchList.訧(dpx, false).
		if (!cellWatchList.鉟() && !cellWatchList.镴())
		{
			writer.謮(疿.RecordId.䲧);
			writer.贼(2146);
			writer.谵(10);
			writer.訧(20u);
			writer.轊(cellWatchList.訧(dpx, false));
			writer.谵();
		}
	}

	private bool 訧(糰.CellIterator iterator, int firstRow, int firstColumn, int maxRow, out int lastRow, out int lastColumn, CellRunState[] runs, int anchorRow, int minCells, int maxCells)
	{
		int blockIndex = iterator.쒶();
		糰.CellBlock[] blocks = 퐟().ꇈ();
		炜.䞄 formula = blocks[blockIndex].ꗤ();
		int blockEnd = blocks[blockIndex].fcu;
		// The helper grows a rectangle of cells whose blocks return the same formula object from
		// ꗤ(). It is skipped when dpv.ggu holds, or when the first block ends at firstRow and
		// formula.鉟() is at most 1.
		if (!dpv.ggu && (firstRow < blockEnd || formula.鉟() > 1u))
		{
			糰 block = blocks[blockIndex].fcq;
			int row = firstRow;
			糰.RowSpanInfo span = block.fbq.cfm[runs[firstColumn].谵];
			// Rows stop at the smallest of maxRow, the span end and firstRow + maxCells − 1.
			int limit = Math.Min(maxRow, span.訧());
			if (limit - firstRow >= maxCells)
			{
				limit = firstRow + maxCells - 1;
			}
			while (true)
			{
				// Extends downward block by block, stopping at limit or at the first block whose
				// formula is a different object.
				row = Math.Min(limit, blockEnd);
				if (row == limit)
				{
					break;
				}
				blockIndex = block.fbs.cey[span.fdn + (row + 1 - span.fdl)].鮞();
				if ((object)blocks[blockIndex].ꗤ() != (object)formula)
				{
					break;
				}
				blockEnd = blocks[blockIndex].fcu;
			}
			int column = firstColumn;
			糰.CellCursor cursor = default(糰.CellCursor);
			for (; column + 1 < runs.Length && (column - firstColumn + 2) * (row - firstRow + 1) < maxCells; column++)
			{
				// The loop stops at a column already claimed from this row, a non-formula cell, or
				// a span ending before row.
				if (runs[column + 1].謮 >= firstRow)
				{
					break;
				}
				block = dpz[column + 1];
				cursor.訧(block, ref runs[column + 1].谵, firstRow);
				if (cursor.贼 != 糰.CellKind.謮)
				{
					break;
				}
				span = block.fbq.cfm[cursor.fcc];
				if (span.訧() < row)
				{
					break;
				}
				int next = firstRow;
				// Every block from firstRow to row in the new column must hold the same formula.
				// next ends past row only if all of them matched.
				do
				{
					blockIndex = block.fbs.cey[span.fdn + (next - span.fdl)].鮞();
					if ((object)blocks[blockIndex].ꗤ() != (object)formula)
					{
						break;
					}
					next = blocks[blockIndex].fcu + 1;
				}
				while (next <= row);
				if (next <= row)
				{
					break;
				}
			}
			// For example, rows 10–13 by columns 2–3 give 8 cells, which passes minCells 6.
			// runs[2..3] then get 謮 = 13, anchor row 10 and anchor column 2.
			if ((row - firstRow + 1) * (column - firstColumn + 1) >= minCells)
			{
				lastRow = row;
				lastColumn = column;
				for (int i = firstColumn; i <= column; i++)
				{
					runs[i].謮 = row;
					runs[i].訧 = anchorRow;
					runs[i].贼 = (short)firstColumn;
				}
				return true;
			}
		}
		// On failure runs is untouched and the outputs fall back to the start cell.
		lastRow = firstRow;
		lastColumn = firstColumn;
		return false;
	}
}
