/*
 * Turns formula text into a tree of formula nodes, using a mutable parser state struct that reads
 * tokens one at a time. Parse sets up the state, reads the first operand token and calls
 * ParseExpression at level 9. The operand, function, name, array-constant and group parsers push
 * nodes into the array taken from parser.NodeStack, and fkk indexes the top slot. Fields fjz, fkg,
 * fka and fjy hold the argument class and flags of the enclosing function argument. ParseFunction
 * saves and restores them around each argument, and RefineOperandClass reads them. Names, sheet
 * references and external names created while parsing are added to the owner's Created list.
 */
using SpreadsheetGear;
using Formulas;
using TokenType = Formulas.TokenInfo.TokenType;

internal sealed partial class ParsingContext
{
	internal partial struct ParserState
	{
		#region Init
		internal ParserState(ParsingContext owner)
		{
			// Zeroes every field first, so flags, counters and the top index start cleared before
			// the owner is stored.
			this = default(ParserState);
			fkd = owner;
		}
		#endregion

		#region accessors
		internal NameBuilderContext CompilationUnit()
		{
			return Owner().NameContext;
		}

		internal ArgumentClass CurrentOperator()
		{
			return fjz;
		}

		internal bool ExtendedSyntax()
		{
			return fki;
		}

		internal FormulaKind Kind()
		{
			return fkh;
		}

		internal ParsingContext Owner()
		{
			return fkd;
		}

		/// <summary>
		/// This only works after a function token has been read, because fkj is dereferenced here
		/// and is set only when an identifier is followed by '('.
		/// </summary>
		internal int CurrentFunctionId()
		{
			return fkj.Id;
		}

		internal TokenType CurrentToken()
		{
			return fkl;
		}

		internal Sheet CurrentSheet()
		{
			return this.ꨀ;
		}
		#endregion

		#region spaces
		internal void AddCloseParenSpaces()
		{
			AddCloseParenSpaces(fkv);
		}

		/// <summary>
		/// Packs the count into the high byte and the tag 4 into the low byte. For example, 3
		/// spaces become 3 &lt;&lt; 8 | 4 = 772. The count wraps the current top node, so a node
		/// must already be at fkk. Counts above 255 lose their high bits in the ushort cast.
		/// </summary>
		internal void AddCloseParenSpaces(int count)
		{
			if (count != 0)
				this.ꛫ[fkk] = new SpaceAttributeNode((ushort)(count << 8 | 4), this.ꛫ[fkk]);
		}

		internal void AddLeadingSpaces()
		{
			AddLeadingSpaces(fkv);
		}

		/// <summary>
		/// This uses the same packing as the close-paren spaces but with low byte 0. For example, 2
		/// spaces give 512. Zero leaves the node unwrapped.
		/// </summary>
		internal void AddLeadingSpaces(int count)
		{
			if (count != 0)
				this.ꛫ[fkk] = new SpaceAttributeNode((ushort)(count << 8), this.ꛫ[fkk]);
		}

		internal void ApplyPendingSpaces()
		{
			AddLeadingSpaces(fkv);
		}

		internal void AddGroupSpaces(int count)
		{
			if (count != 0)
				this.ꛫ[fkk] = new SpaceAttributeNode((ushort)(count << 8), this.ꛫ[fkk]);
		}
		#endregion

		#region HasTarget
		/// <summary>
		/// Reports whether the name context has an external source. With a source, unresolved
		/// bracketed references become #REF! tokens instead of failing.
		/// </summary>
		internal bool HasTarget()
		{
			return CompilationUnit().ExternalSource() != null;
		}
		#endregion

		#region ReadOperandToken
		internal bool ReadOperandToken()
		{
			// fkv keeps the skipped whitespace count so the node built from this token can record
			// it later, and fkq is reset to -1 because this token sets no operator level unless it
			// is a prefix sign.
			fkv = fku.SkipWhitespace();
			fkq = -1;
			bool leadingPlus = fku.TryConsume('+');
			int start = fku.Position();
			char c;
			// An identifier or number is tried only when no space follows an optional '+' and the
			// next character is not '-'. So "+ 5" and "+-5" fall through to the unary-plus path.
			if (fku.SkipWhitespace() == 0 && fku.Peek() != '-')
			{
				int nameStart = fku.Position();
				if (ReadIdentifier())
				{
					int nameEnd = fku.Position();
					if (!leadingPlus)
					{
						// External references are returned as they are. Only other identifiers are
						// checked for a following '(' or for boolean and unresolved forms.
						if (fkl != TokenType.ExternalReference)
						{
							if (fku.TryConsume('('))
							{
								if (fkl == TokenType.Name)
								{
									if (TryFunctionName())
										return true;
									// A name followed by '(' that is not a known function name is
									// accepted only without a sheet qualifier. It is then parsed
									// as a name, which pushes a node, and looked up as a function
									// below.
									if (fkr.HasSheet() || !ParseName(true))
										return false;
								}
								else
								{
									// A cell-like identifier followed by '(' is re-wrapped as
									// plain name text and tried as a function name. If that fails,
									// the whole token fails.
									if (fkl == TokenType.CellReference)
									{
										fkr.Name = new FormulaText(ref fku, nameStart, nameEnd);
										if (TryFunctionName())
											return true;
										return false;
									}
									if (fkl == TokenType.NameX)
									{
										if (!ParseName(true))
											return false;
									}
									else
										return false;
								}
								// If the lookup finds nothing, the shared UnknownFunction is used,
								// so the call still parses as a variable-argument function.
								fkj = Owner().LookupFunction(ref fkr.Name, ParsingContext.FunctionLookup);
								if (fkj == null)
									fkj = ParsingContext.UnknownFunction;
								fkl = TokenType.FunctionVariable;
							}
							else if (fkr.IsIdentifier())
							{
								// This is checked before the unresolved-reference skip, so a
								// boolean spelling always becomes a Boolean token.
								if (fkr.Name.TryParseBoolean(out fkn))
								{
									fkl = TokenType.Boolean;
									return true;
								}
								if (HasTarget() && fku.SkipUnresolved())
								{
									fkl = TokenType.Error;
									fkf = ValueError.Ref;
									return true;
								}
							}
						}
						// The identifier's token type stays as it was set while reading it. The
						// caller dispatches on it in ParseOperand.
						return true;
					}
				}
				else if (fku.TryReadNumber(ref fko))
				{
					fkl = TokenType.Number;
					// The number counts as Integer only when it equals its ushort truncation. For
					// example, 3 gives Integer, 2.5 gives Number because (ushort)2.5 is 2, and
					// 70000 gives Number.
					if ((ushort)fko == fko)
						fkl = TokenType.Integer;
					return true;
				}
			}
			// A '+' that did not lead directly into a number becomes a unary prefix. The position
			// goes back to just after the '+', so the operand, such as A1 in "+A1", is read again
			// as the next token.
			if (leadingPlus)
			{
				fku.Reset(start);
				fkq = 3;
				fkl = TokenType.UnaryPlus;
				return true;
			}
			c = fku.Peek();
			switch (c)
			{
				case '-':
					fku.Advance();
					fkq = 3;
					fkl = TokenType.Negate;
					return true;
				case '{':
					fku.Advance();
					fkl = TokenType.OpenBrace;
					return true;
				case '}':
					fku.Advance();
					fkl = TokenType.CloseBrace;
					return true;
				case '"':
					return ReadString();
				case '#':
					// A '#' that does not start a recognised error literal makes the whole token
					// fail.
					if (fku.TryReadError(out fkf))
					{
						fkl = TokenType.Error;
						return true;
					}
					return false;
				case '(':
					fku.Advance();
					fkl = TokenType.OpenParen;
					return true;
				case ')':
					fku.Advance();
					fkl = TokenType.CloseParen;
					return true;
				case '[':
					if (HasTarget() && fku.SkipUnresolved())
					{
						fkl = TokenType.Error;
						fkf = ValueError.Ref;
						return true;
					}
					return false;
				default:
					FormulaLocale locale = fku.Locale();
					// Separators are compared with the locale's characters at parse time, so the
					// same text can tokenize differently under another locale.
					if (c == locale.ListSeparator())
					{
						fku.Advance();
						fkl = TokenType.ListSeparator;
						return true;
					}
					if (c == locale.AlternateSeparator())
					{
						fku.Advance();
						fkl = TokenType.AlternateSeparator;
						return true;
					}
					return false;
			}
		}
		#endregion

		#region ReadOperatorToken
		internal bool ReadOperatorToken()
		{
			// fkl defaults to End so that hitting the end of text, or stopping before a separator,
			// reports End without consuming anything.
			fkv = fku.SkipWhitespace();
			fkq = -1;
			fkl = TokenType.End;
			char c = fku.Peek();
			if (c == 0)
				return true;
			switch (c)
			{
				case '<':
					// fkq holds the operator level set here: range 0, intersection 1, union 2,
					// percent and prefix signs 3, power 5, multiply and divide 6, add and subtract
					// 7, concatenate 8, comparisons 9. Top-level parsing starts at 9.
					fkq = 9;
					fkl = TokenType.LessThan;
					fku.Advance();
					// After '<', a second character is checked, so "<=" and "<>" are read as one
					// token. A lone "<" stays LessThan.
					switch (fku.Peek())
					{
						case '=':
							fkl = TokenType.LessOrEqual;
							fku.Advance();
							break;
						case '>':
							fkl = TokenType.NotEqual;
							fku.Advance();
							break;
					}
					return true;
				case '=':
					fkq = 9;
					fkl = TokenType.Equal;
					fku.Advance();
					return true;
				case '>':
					fkq = 9;
					fkl = TokenType.GreaterThan;
					fku.Advance();
					if (fku.Peek() == '=')
					{
						fkl = TokenType.GreaterOrEqual;
						fku.Advance();
					}
					return true;
				case '&':
					fku.Advance();
					fkq = 8;
					fkl = TokenType.Concatenate;
					return true;
				case '+':
					fku.Advance();
					fkq = 7;
					fkl = TokenType.Add;
					return true;
				case '-':
					fku.Advance();
					fkq = 7;
					fkl = TokenType.Subtract;
					return true;
				case '*':
					fku.Advance();
					fkq = 6;
					fkl = TokenType.Multiply;
					return true;
				case '/':
					fku.Advance();
					fkq = 6;
					fkl = TokenType.Divide;
					return true;
				case '^':
					fku.Advance();
					fkq = 5;
					fkl = TokenType.Power;
					return true;
				case '%':
					fku.Advance();
					fkq = 3;
					fkl = TokenType.Percent;
					return true;
				case ':':
					fku.Advance();
					fkq = 0;
					fkl = TokenType.Range;
					return true;
				case ')':
					fku.Advance();
					fkl = TokenType.CloseParen;
					return true;
				default:
					if (c == fku.Locale().ListSeparator())
					{
						// What the list separator means depends on the mode. StopAtSeparator
						// leaves it unread and reports End, NoSeparator fails, and Arguments makes
						// it an argument separator. Any other mode, such as Group, reads it as the
						// union operator, so "(A1,B1)" is a union.
						switch (this.ꓝ)
						{
							case ParseMode.StopAtSeparator:
								return true;
							case ParseMode.NoSeparator:
								return false;
							case ParseMode.Arguments:
								fkl = TokenType.ListSeparator;
								fku.Advance();
								return true;
							default:
								fkq = 2;
								fkl = TokenType.Union;
								fku.Advance();
								return true;
						}
					}
					// If whitespace was skipped and no operator character follows, one space is
					// taken as the intersection operator and the rest stay counted. For example,
					// "A1  B1" gives Intersection with fkv left at 1.
					if (fkv != 0)
					{
						fkv--;
						fkq = 1;
						fkl = TokenType.Intersection;
						return true;
					}
					return false;
			}
		}
		#endregion

		#region RefineOperandClass
		/// <summary>
		/// Chooses the operand class for a node from the argument class the enclosing context
		/// expects (fjz) and the flags fkg, fka and fjy, which ParseFunction sets per argument. For
		/// example, a Value argument with fkg set forces Array. A Reference argument turns any
		/// non-reference operand into Array.
		/// </summary>
		internal OperandClass RefineOperandClass(OperandClass operandClass, FormulaNode node)
		{
			switch (fjz)
			{
				case ArgumentClass.Value:
				case ArgumentClass.ScalarValue:
				case ArgumentClass.ForcedValue:
				{
					// This applies to all three value classes: either array flag forces Array.
					// With only fjy set, an Array operand is kept and anything else becomes Value.
					// With no flags, the operand always becomes Value.
					if (fkg || fka)
					{
						operandClass = OperandClass.Array;
					}
					else if (fjy)
					{
						if (operandClass != OperandClass.Array)
							operandClass = OperandClass.Value;
					}
					else
					{
						operandClass = OperandClass.Value;
					}
					break;
				}
				case ArgumentClass.ArrayOrValue:
				{
					if (operandClass == OperandClass.Value && (fkg || fka))
						operandClass = OperandClass.Array;
					break;
				}
				case ArgumentClass.ArrayOrReference:
				{
					if (operandClass == OperandClass.Value && (fkg || fka))
						operandClass = OperandClass.Array;
					break;
				}
				case ArgumentClass.Array:
				{
					operandClass = OperandClass.Array;
					break;
				}
				case ArgumentClass.Reference:
				{
					if (operandClass != OperandClass.Reference)
						operandClass = OperandClass.Array;
					break;
				}
				case ArgumentClass.NoArray:
				{
					if (operandClass == OperandClass.Array)
						operandClass = OperandClass.Value;
					break;
				}
				case ArgumentClass.None:
				case ArgumentClass.Ignored:
				{
					operandClass = OperandClass.Value;
					break;
				}
				case ArgumentClass.Range:
				{
					// Array flags take priority. Otherwise, an operand already classed as
					// Reference, or a node that is not a reference, is downgraded to Value. A
					// non-Reference class on a reference node is kept.
					if (fkg || fka)
						operandClass = OperandClass.Array;
					else if (operandClass == OperandClass.Reference || !node.IsReference())
						operandClass = OperandClass.Value;
					break;
				}
				case ArgumentClass.ReferenceOrArray:
				{
					if (fkg || fka || fkh == FormulaKind.Array)
						operandClass = OperandClass.Array;
					else if (operandClass != OperandClass.Array)
						operandClass = OperandClass.Value;
					break;
				}
				case ArgumentClass.AnyReference:
				{
					if (operandClass != OperandClass.Array)
					{
						// A non-array operand becomes Value only in cell formulas. In every other
						// formula kind it becomes Array.
						if (fkh == FormulaKind.Cell)
							operandClass = OperandClass.Value;
						else
							operandClass = OperandClass.Array;
					}
					break;
				}
				case ArgumentClass.Criteria:
				{
					if (operandClass != OperandClass.Reference)
					{
						if (fkg || fka)
							operandClass = OperandClass.Array;
						else if (!fjy)
							operandClass = OperandClass.Value;
					}
					break;
				}
			}
			return operandClass;
		}
		#endregion

		#region MapToken
		internal TokenType MapToken(TokenType type)
		{
			return type;
		}

		internal TokenType MapTokenForArray(TokenType type)
		{
			return type;
		}
		#endregion

		#region TryCreateSheetReference
		internal bool TryCreateSheetReference(out SheetReference reference)
		{
			reference = null;
			// Without a sheet qualifier, this succeeds with a null reference. A qualifier that
			// cannot be resolved against the workbook fails.
			if (fkr.HasSheet())
			{
				if (!fkr.Resolve(fkw))
					return false;
				// With no sheet resolved, both ends of the span default to the source's first
				// target.
				if (fkr.FirstSheet == null)
					fkr.FirstSheet = fkr.LastSheet = fkr.Source.Target(0);
				reference = fkw.SheetReferences().Get(fkr.Source, fkr.FirstSheet, fkr.LastSheet, false);
				fkd.Created.Add(reference);
			}
			return true;
		}
		#endregion

		#region Parse
		internal FormulaNode Parse(ParsingContext parser, ref FormulaText text, Sheet sheet, int row, int column, FormulaKind kind, ReferenceStyle style, Sheet scopeSheet, ParseMode mode, bool restricted, bool qualifyLocalNames, bool extendedSyntax)
		{
			// Every piece of per-parse state is overwritten here, so the struct can be reused
			// across parses once the previous call has returned.
			ParseContext context = parser.Context();
			fkd = parser;
			fke = context;
			fku = text;
			this.ꨀ = sheet;
			fkw = sheet.Workbook;
			fkt = row;
			fkb = column;
			fkh = kind;
			fki = extendedSyntax;
			fks = style;
			fkc = scopeSheet;
			fkp = qualifyLocalNames;
			this.ꓝ = mode;
			this.ꗤ = restricted;
			context.Workspace.SetSheet(sheet);
			fkm = false;
			// The formula kind value is reused directly as the top-level argument class that
			// operands are refined against.
			fjz = (ArgumentClass)kind;
			fkg = fka = fjy = false;
			// A top index of -1 means the stack is empty. The first push uses ++fkk and lands at
			// slot 0.
			fkk = -1;
			this.ꛫ = parser.NodeStack;
			FormulaNode result = null;
			// The parse succeeds only if the whole text is used up. A trailing token that
			// ParseExpression does not absorb leaves fkl other than End, and the result stays
			// null.
			if (ReadOperandToken() && ParseExpression(9) && fkl == TokenType.End)
			{
				result = this.ꛫ[0];
				// A root Add or Subtract node is rebuilt from its two operands as an AddNode or
				// SubtractNode. Any other root is refined against the top-level argument class.
				switch (result.Token())
				{
					case TokenType.Add:
						this.ꛫ[0] = new AddNode(result.Operand(0), result.Operand(1));
						break;
					case TokenType.Subtract:
						this.ꛫ[0] = new SubtractNode(result.Operand(0), result.Operand(1));
						break;
					default:
						FormulaNode.Refine(ref this, ref this.ꛫ[0]);
						break;
				}
				parser.Complete(0, 1);
				result = this.ꛫ[0];
			}
			fkd = null;
			// Slots are cleared up to the first null slot, so a stack left partly filled by a
			// failed parse does not hold nodes into the next parse.
			for (int i = 0; i < this.ꛫ.Length && this.ꛫ[i] != null; i++)
				this.ꛫ[i] = null;
			this.ꛫ = null;
			// On failure the parser is reset. On success the advanced reader is written back, so
			// the caller's text points just past the parsed formula.
			if (result == null)
				parser.Reset();
			else
				text = fku;
			context.Workspace.SetSheet(null);
			fke = null;
			return result;
		}
		#endregion

		#region ParseArrayConstant
		/// <summary>
		/// Called after ReadOperandToken has already consumed the '{'. The spaces before the brace
		/// are saved at the start and applied to the array node at the end.
		/// </summary>
		internal bool ParseArrayConstant()
		{
			// The staging buffer is created inside the workspace's array scope and starts at 1x1.
			// It grows as separators are seen, and the final array is copied out of it.
			fke.Workspace.EnterArray();
			ArrayValue buffer = fke.Workspace.ArrayBuffer().Create(1, 1);
			fke.Workspace.ExitArray();
			int spaces = fkv;
			int columns = 1;
			int row = 0;
			int column = 0;
			ArrayElement element;
			char c;
			while (true)
			{
				element = buffer.Item(column, row);
				if (!ReadOperandToken())
					return false;
				switch (fkl)
				{
					case TokenType.Integer:
					case TokenType.Number:
						element.SetValue(fko);
						break;
					case TokenType.String:
						this.ꟲ.CopyTo(ref element.Text);
						element.CommitText();
						break;
					case TokenType.Boolean:
						element.SetValue(fkn);
						break;
					case TokenType.Error:
						element.SetValue(fkf);
						break;
					case TokenType.UnaryPlus:
						// A sign is allowed only directly before a number, which is read straight
						// into the element. For example, "-3" stores -3, and "-A1" fails the whole
						// constant.
						if (fku.TryReadNumber(ref element.Number))
							element.CommitNumber();
						else
							return false;
						break;
					case TokenType.Negate:
						if (fku.TryReadNumber(ref element.Number))
						{
							element.Number = -element.Number;
							element.CommitNumber();
						}
						else
							return false;
						break;
					default:
						return false;
				}
				column++;
				fku.SkipSpaces();
				c = fku.Peek();
				if (c == fku.Locale().ArrayColumnSeparator())
				{
					fku.Advance();
					// The first row sets the width. Each column separator on row 0 widens the
					// buffer by one.
					if (row == 0)
					{
						buffer.Resize(columns = column + 1, 1);
						continue;
					}
					// On later rows, a column separator is allowed only while the row is shorter
					// than the first. One more element than the width returns false.
					if (column != columns)
						continue;
					return false;
				}
				if (c != fku.Locale().ArrayRowSeparator())
					break;
				fku.Advance();
				// Every row must have exactly the first row's width before a row separator.
				// Tracing {1,2;3,4}: row 0 reaches width 2, the row separator grows the buffer to
				// two rows, row 1 fills 2 columns, and the '}' check then passes.
				if (column != columns)
					return false;
				buffer.Resize(columns, ++row + 1);
				column = 0;
			}
			// The closing brace is accepted only after a complete last row. The result is a new
			// constant array sized rows by columns, pushed as one node.
			if (c == '}' && column == columns)
			{
				fku.Advance();
				ArrayValue array = new ArrayValue(row + 1, columns);
				array.CopyFrom(buffer);
				array.IsConstant = true;
				this.ꛫ[++fkk] = new ArrayNode(TokenType.Array, array);
				AddLeadingSpaces(spaces);
				return true;
			}
			return false;
		}
		#endregion

		#region ParseName
		/// <summary>
		/// Resolves the current name token into a defined name, a sheet reference or an external
		/// name, then pushes one NameNode or ExternalNameNode. beforeParenthesis is true when the
		/// name is used as a function, which allows a function-name lookup for names without a
		/// sheet qualifier.
		/// </summary>
		internal bool ParseName(bool beforeParenthesis)
		{
			SheetReference sheetReference = null;
			DefinedName name = null;
			ExternalDefinedName externalName = null;
			bool hasSource = CompilationUnit().ExternalSource() != null;
			if (fkl == TokenType.Name)
			{
				Sheet sheet = this.ꨀ;
				DefinedName.NameResolverEntry names = sheet.Workbook.Names();
				// A name scoped to the scope sheet takes priority. Only if none is found is the
				// workbook-level name searched.
				if (fkc != null)
					name = names.Find(ref fkr.Name, fkc, true);
				if (name == null)
				{
					name = names.Find(ref fkr.Name, null, false);
					if (name == null)
					{
						if (!fkr.Name.IsValidName(CompilationUnit()))
							return false;
						ExternalName function = null;
						if (beforeParenthesis && !fkr.HasSheet())
							function = Owner().FindFunctionName(ref fkr.Name, false);
						if (function != null)
						{
							// For prefixed function names, the prefixed text is looked up as a
							// workbook name. If it is missing, a new name is created, defined as a
							// #NAME? error and marked as a function, and it is recorded in
							// Created.
							if (function.RequiresPrefix)
							{
								string functionName = ((FunctionInfo)function).Name();
								TextBuilder builder = new TextBuilder(6 + functionName.Length);
								builder.AppendRaw("");
								builder.Append(functionName);
								fkr.Name = new FormulaText(CompilationUnit().Locale(), builder);
								name = names.Find(ref fkr.Name, null, false);
								if (name == null)
								{
									name = names.CreateEntry();
									FormulaNode definition = fkd.Share(Owner().ErrorNode(ValueError.Name));
									name.Initialize(builder, null, definition, false, false, null, 0);
									name.MarkFunction();
									fkd.Created.Add(name);
								}
							}
							else
							{
								CreateMissingName(ref sheetReference, ref externalName, default(FormulaText), ((FunctionInfo)function).Name());
							}
						}
						else if (fkr.Name.Matches(""))
						{
							CreateMissingName(ref sheetReference, ref externalName, fkr.Name, null);
						}
						else
						{
							// An unknown but valid name is added as a new entry. It is scoped to
							// the current sheet only when the token carried a sheet qualifier.
							name = names.CreateEntry();
							name.Initialize(ref fkr.Name, fkr.HasSheet() ? sheet : null, true, true, null, 0);
							fkd.Created.Add(name);
						}
					}
				}
				else if (fkp && !hasSource)
				{
					sheetReference = sheet.Workbook.SheetReferences().Get(sheet);
					fkl = TokenType.NameX;
				}
			}
			else
			{
				if (!fkr.Resolve(fkw))
					return false;
				BookReference source = fkr.Source;
				BookReference.RangeReferenceTarget first = fkr.FirstSheet;
				// A qualifier spanning more than one sheet cannot scope a name, so it fails.
				if (!ReferenceEquals(first, fkr.LastSheet))
					return false;
				Book book = source.Workbook();
				if (book != null)
				{
					Sheet scope = first != null ? first.Sheet() : null;
					// Without an explicit sheet, the scope sheet is used, but only when it belongs
					// to the same book as the reference.
					if (scope == null && !hasSource)
					{
						scope = fkc;
						if (scope != null && !ReferenceEquals(scope.Workbook, book))
							scope = null;
					}
					DefinedName.NameResolverEntry names = book.Names();
					if (scope != null)
					{
						name = names.Find(ref fkr.Name, scope, false);
						// A workbook-level hit from a scoped search is discarded when there is no
						// external source and the source does not allow new names.
						if (name != null && name.Scope() == null && !hasSource && !source.AllowsNewNames())
							name = null;
					}
					if (name == null)
					{
						if (first == null || !hasSource)
							name = names.Find(ref fkr.Name, null, false);
						if (name == null)
						{
							if (source.AllowsNewNames())
							{
								name = names.Add(fkr.Name, first != null ? first.Sheet() : null, true);
								fkd.Created.Add(name);
							}
							else if (first == null)
							{
								// When new names are not allowed and no sheet was given, the
								// source's first target sheet is tried as the scope. If that
								// fails, first is cleared so the external name is recorded without
								// a sheet.
								first = source.Target(0);
								if (first.Sheet() != null)
								{
									name = names.Find(ref fkr.Name, first.Sheet(), false);
									if (name == null)
										first = null;
								}
							}
						}
					}
				}
				if (name != null)
				{
					Sheet nameSheet = name.Sheet();
					if (nameSheet != null)
						first = source.Target(nameSheet.Index);
					else
						first = null;
					// A name from this workbook gets a sheet reference to its own sheet. A name
					// from another book becomes an external name entry that points to it, and name
					// is cleared so an ExternalNameNode is built below.
					if (ReferenceEquals(name.Book(), fkw))
					{
						sheetReference = fkw.SheetReferences().Get(source, first, first, false);
						fkd.Created.Add(sheetReference);
					}
					else
					{
						sheetReference = fkw.SheetReferences().Get(source, null, null, false);
						fkd.Created.Add(sheetReference);
						FormulaText nameText = new FormulaText(fku.Locale(), name.Name());
						externalName = sheetReference.Source().ExternalNames().Add(nameSheet != null ? nameSheet.Index : -1, nameText, null, null, name, ExternalDefinedName.NodeFlags.None);
						fkd.Created.Add(externalName);
						name = null;
					}
				}
				else
				{
					// When no name is found, it must still be a valid name. It is then recorded as
					// a new external name on the source, with sheet index -1 when no sheet
					// applies.
					if (!fkr.Name.IsValidName(CompilationUnit()))
						return false;
					sheetReference = fkw.SheetReferences().Get(source, null, null, false);
					externalName = source.ExternalNames().Add(first != null ? first.Index() : -1, fkr.Name, null, null, null, ExternalDefinedName.NodeFlags.None);
					fkd.Created.Add(externalName);
				}
			}
			if (sheetReference == null)
				this.ꛫ[++fkk] = new NameNode(fkl, name, fkc);
			else
				this.ꛫ[++fkk] = new ExternalNameNode(fkl, sheetReference, externalName, name);
			return true;
		}
		#endregion

		#region CreateMissingName
		/// <summary>
		/// Finds or adds an external name at sheet index -1 under a sheet reference obtained with
		/// Get(true). A newly added name is defined as a #REF! error. In every case, the token type
		/// is switched to NameX so the caller builds an ExternalNameNode.
		/// </summary>
		private void CreateMissingName(ref SheetReference sheetReference, ref ExternalDefinedName externalName, FormulaText nameText, string functionName)
		{
			ParsingContext owner = Owner();
			sheetReference = fkw.SheetReferences().Get(true);
			owner.Created.Add(sheetReference);
			ExternalDefinedName.NodeFactory factory = sheetReference.Source().ExternalNames();
			externalName = factory.Find(-1, fkr.Name);
			if (externalName == null)
			{
				FormulaNode definition = owner.Share(Owner().ErrorNode(ValueError.Ref));
				externalName = factory.Add(-1, nameText, functionName, definition, null, ExternalDefinedName.NodeFlags.None);
			}
			owner.Created.Add(externalName);
			fkl = TokenType.NameX;
		}
		#endregion

		#region ParseFunction
		/// <summary>
		/// Parses the argument list after a function token, with the '(' already consumed. The
		/// argument flags and mode are saved so they can be restored for the enclosing expression.
		/// Arguments mode makes ReadOperatorToken return list separators as argument separators
		/// instead of unions.
		/// </summary>
		internal bool ParseFunction()
		{
			FunctionInfo function = fkj;
			bool savedFkg = fkg;
			bool savedFka = fka;
			bool savedFjy = fjy;
			TokenType token = fkl;
			bool savedInFunction = fkm;
			ParseMode savedMode = this.ꓝ;
			int spaces = fkv;
			fkm = true;
			this.ꓝ = ParseMode.Arguments;
			// The token type is offset by 32 for functions returning Value and by 64 for those
			// returning Array. A later check against CommandFlag inspects the same token bits.
			if (function.ReturnClass == ArgumentClass.Value)
				token += 32;
			else if (function.ReturnClass == ArgumentClass.Array)
				token += 64;
			FormulaNode node;
			// A function that takes no arguments must be followed directly by ')'. Its node takes
			// a fresh slot.
			if (function.MaxArgs == 0)
			{
				if (!ReadOperatorToken() || fkl != TokenType.CloseParen)
				{
					fkm = savedInFunction;
					this.ꓝ = savedMode;
					return false;
				}
				node = fkd.FunctionNode(token, function.Id, ++fkk, 0, fkw);
			}
			else
			{
				if (!ReadOperandToken())
				{
					fkm = savedInFunction;
					this.ꓝ = savedMode;
					return false;
				}
				int count = 0;
				while (true)
				{
					if (fkl == TokenType.CloseParen)
					{
						// Too few arguments fails. On success, the top index moves back to the
						// first argument's slot. For example, 3 arguments in slots 4 to 6 give 6 -
						// (3 - 1) = 4, and zero arguments give a fresh slot one past the top.
						if (count >= function.MinArgs)
						{
							fkk -= count - 1;
							if ((token & TokenType.CommandFlag) != 0)
							{
								node = fkd.FunctionNode(token, function.Id, fkk, count, fkw);
							}
							else
							{
								// Function ids 1 and 100 and the unknown function are always built
								// with the variable-argument token type.
								if (function.Id == 1 || function.Id == 100 || ReferenceEquals(function, ParsingContext.UnknownFunction))
									token = TokenType.FunctionVariable;
								node = fkd.FunctionNode(token, function.Id, fkk, count, fkh, fkw);
								if (function.Id == 255)
									fkk--;
							}
							break;
						}
						return false;
					}
					ArgumentClass previous = fjz;
					fjz = function.ParameterClass(count);
					// ForcedValue carries into a Value parameter, so forced evaluation reaches
					// nested arguments.
					if (previous == ArgumentClass.ForcedValue && fjz == ArgumentClass.Value)
						fjz = ArgumentClass.ForcedValue;
					// Before each argument, the flags are adjusted per function id, then set again
					// below from the formula kind and the parameter class. They affect only this
					// argument's RefineOperandClass calls.
					if (function.Id == 101 || function.Id == 102 || function.Id == 8 || function.Id == 9)
					{
						fkg = fka = fjy = false;
					}
					else if (function.Id == 29 || function.Id == 125)
					{
						fkg = fka = fjy = false;
					}
					else if (function.Id == 1 || function.Id == 100 || ReferenceEquals(function, ParsingContext.UnknownFunction))
					{
						fkg = fka = false;
						fjy = true;
					}
					else if (function.Id == 78)
					{
						if (previous != ArgumentClass.Range && previous != ArgumentClass.ReferenceOrArray)
							fka = false;
						if (previous != ArgumentClass.Reference)
							fjy = false;
					}
					else if (function.Id == 83)
					{
						if (fkh == FormulaKind.Array)
							fjz = ArgumentClass.Array;
					}
					else if (function.Id == 148)
					{
						if (previous != ArgumentClass.Range && previous != ArgumentClass.ReferenceOrArray)
							fka = false;
						else if (fka)
							fkg = true;
						if (previous != ArgumentClass.ReferenceOrArray && previous != ArgumentClass.AnyReference && previous != ArgumentClass.Range)
							fjy = false;
					}
					switch (fkh)
					{
						case FormulaKind.Cell:
						{
							if (fjz == ArgumentClass.Array)
								fkg = true;
							else if (fjz == ArgumentClass.Reference)
								fka = true;
							else if (fjz == ArgumentClass.AnyReference || fjz == ArgumentClass.ArrayOrReference || fjz == ArgumentClass.Range || fjz == ArgumentClass.ReferenceOrArray)
								fjy = true;
							break;
						}
						case FormulaKind.Array:
						{
							if (fjz == ArgumentClass.Array)
								fkg = true;
							else if (fjz == ArgumentClass.ArrayOrValue || fjz == ArgumentClass.Reference || fjz == ArgumentClass.ArrayOrReference || fjz == ArgumentClass.Range || fjz == ArgumentClass.ReferenceOrArray)
								fka = true;
							else if (fjz == ArgumentClass.AnyReference)
								fjy = true;
							break;
						}
						default:
						{
							if (fjz == ArgumentClass.ArrayOrValue || fjz == ArgumentClass.Array || fjz == ArgumentClass.ArrayOrReference || fjz == ArgumentClass.Reference || fjz == ArgumentClass.Range || fjz == ArgumentClass.ReferenceOrArray || fjz == ArgumentClass.AnyReference || (function.ReturnClass == ArgumentClass.Value && fjz != ArgumentClass.ForcedValue || function.ReturnClass == ArgumentClass.Array))
								fkg = true;
							break;
						}
					}
					// Each argument is a full expression at level 9. Its node is refined while the
					// flags still describe this argument, and then the flags are restored.
					if (!ParseExpression(9))
						return false;
					FormulaNode.Refine(ref this, ref this.ꛫ[fkk]);
					fjz = previous;
					fkg = savedFkg;
					fka = savedFka;
					fjy = savedFjy;
					count++;
					if (fkl == TokenType.ListSeparator)
					{
						// A separator past MaxArgs fails. A ')' right after a separator is a
						// trailing empty argument, so "F(1,)" counts as 2 arguments with the
						// second missing.
						if (count == function.MaxArgs || !ReadOperandToken())
							return false;
						if (fkl == TokenType.CloseParen)
						{
							this.ꛫ[++fkk] = fkd.MissingArgument;
							count++;
						}
					}
					else if (fkl != TokenType.CloseParen)
						return false;
				}
			}
			// The function node replaces the first argument's slot, or fills the fresh slot when
			// there are no arguments. The '(' spacing and ')' spacing are then attached to it.
			this.ꛫ[fkk] = node;
			fkm = savedInFunction;
			this.ꓝ = savedMode;
			AddLeadingSpaces(spaces);
			AddCloseParenSpaces();
			return ReadOperatorToken();
		}
		#endregion

		#region ParseOperand
		internal bool ParseOperand()
		{
			TokenType token = fkl;
			switch (token)
			{
				case TokenType.OpenBrace:
				{
					return ParseArrayConstant() && ReadOperatorToken();
				}
				case TokenType.Boolean:
				{
					this.ꛫ[++fkk] = fkd.BooleanNode(fkn);
					AddLeadingSpaces();
					return ReadOperatorToken();
				}
				case TokenType.Error:
				{
					FormulaNode error;
					if (fkf != ValueError.Ref)
						error = fkd.ErrorNode(fkf);
					else
						error = new TokenNode(TokenType.RefError);
					this.ꛫ[++fkk] = error;
					AddLeadingSpaces();
					return ReadOperatorToken();
				}
				case TokenType.Function:
				case TokenType.FunctionVariable:
				{
					bool parsed = false;
					// Function nesting is capped: once the depth counter reaches 65, the call
					// fails instead of recursing further.
					if (this.ꏖ < 65)
					{
						this.ꏖ++;
						parsed = ParseFunction();
						this.ꏖ--;
					}
					return parsed;
				}
				case TokenType.Integer:
				{
					// Integer tokens always hold whole values from 0 to 65535, so the int cast
					// loses nothing.
					this.ꛫ[++fkk] = fkd.IntegerNode((int)fko);
					AddLeadingSpaces();
					return ReadOperatorToken();
				}
				case TokenType.Number:
				{
					this.ꛫ[++fkk] = new NumberNode(fko);
					AddLeadingSpaces();
					return ReadOperatorToken();
				}
				case TokenType.CellReference:
				case TokenType.AreaReference:
				case TokenType.ColumnRange:
				case TokenType.RowRange:
				case TokenType.ExternalReference:
				{
					if (!ParseReference())
						return false;
					AddLeadingSpaces();
					return ReadOperatorToken();
				}
				case TokenType.Name:
				case TokenType.NameX:
				{
					if (!ParseName(false))
						return false;
					AddLeadingSpaces();
					return ReadOperatorToken();
				}
				case TokenType.String:
				{
					this.ꛫ[++fkk] = fkd.StringNode(ref this.ꟲ, fkw);
					AddLeadingSpaces();
					return ReadOperatorToken();
				}
				case TokenType.OpenParen:
				{
					bool savedInFunction = fkm;
					ParseMode savedMode = this.ꓝ;
					int spaces = fkv;
					fkm = false;
					this.ꓝ = ParseMode.Group;
					// Parenthesised nesting is capped at 256 levels. Past that, the group fails.
					// Inside, the mode is Group, so a list separator parses as a union.
					if (this.ꋏ < 256)
					{
						this.ꋏ++;
						bool closed = ReadOperandToken() && ParseExpression(9) && fkl == TokenType.CloseParen;
						this.ꋏ--;
						fkm = savedInFunction;
						this.ꓝ = savedMode;
						if (closed)
						{
							this.ꛫ[fkk] = new ParenthesesNode(this.ꛫ[fkk]);
							AddGroupSpaces(spaces);
							AddCloseParenSpaces();
							return ReadOperatorToken();
						}
					}
					return false;
				}
				case TokenType.CloseParen:
				case TokenType.ListSeparator:
				{
					// Inside a function's arguments, an empty slot before ',' or ')' becomes a
					// missing-argument node. The current token is left unread so the caller still
					// sees the separator or close paren.
					if (fkm)
					{
						this.ꛫ[++fkk] = fkd.MissingArgument;
						AddLeadingSpaces();
						return true;
					}
					return false;
				}
				case TokenType.Placeholder:
				{
					AppendPlaceholder();
					AddLeadingSpaces();
					return ReadOperatorToken();
				}
				default:
				{
					return false;
				}
			}
		}
		#endregion
	}
}
