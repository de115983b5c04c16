/// <summary>
/// Drives a fill gesture over worksheet views, with two shared fields. 稣 sets isFilling once its
/// checks pass and clears the indicators on every view. 腔 and 艛 then pass each position to
/// TrackFill, which picks a direction and stretches the source range into a target range. 笪 trims
/// the target with TryApplyRangeAsync, runs the command that FillSelectionAsync builds and selects
/// the target only if both succeed. 簱 abandons the fill instead, and both 笪 and 簱 reset isFilling.
/// </summary>
internal abstract class 抦 : 憟
{
	/// <summary>
	/// While false, 腔, 艛 and 笪 skip their fill work, and 荢 and 罆 return true.
	/// </summary>
	private bool isFilling;

	/// <summary>
	/// Set by TrackFill. It decides which axis the target grows along, which value 砕 returns and
	/// which command FillSelectionAsync builds.
	/// </summary>
	private bool fillVertically;

	[System.Runtime.CompilerServices.SpecialName]
	private 覌 FillView()
	{
		return 馐().삚();
	}

	internal 抦(棐 A_0, 繣 A_1)
		: base(A_0, A_1)
	{
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal override bool 眎()
	{
		return false;
	}

	internal override 낖 砕(鼟 A_0)
	{
		if (A_0.鍦())
		{
			// Vertical fills map to 麳, horizontal fills to 鶬, and 鑭 is returned whenever A_0.鍦()
			// is false.
			if (!fillVertically)
			{
				return 낖.鶬;
			}
			return 낖.麳;
		}
		return 낖.鑭;
	}

	internal override 낖 虷(鼟 A_0, 큯 A_1)
	{
		return 砕(A_0);
	}

	internal override System.Threading.Tasks.Task<bool> 礜(虷 A_0, 鼟 A_1)
	{
		return 蝾.訧(鞂().삚().訧(A_1.贼(), A_1.谵()));
	}

	internal override async System.Threading.Tasks.Task<坙> 稣(虷 A_0, 鼟 A_1)
	{
		坙 result = await 蝾.謮<坙>(A_0, base.稣(A_0, A_1));
		if (((坙)this).遑() || ((坙)this).贼())
		{
			// The fill starts only when 鍦() is false and the awaited 谵(A_0) is true.
			bool flag = ((坙)this).酘().鍦();
			if (!flag)
			{
				flag = !(await 蝾.謮<bool>(A_0, ((坙)this).酘().谵(A_0)));
			}
			if (!flag)
			{
				isFilling = true;
				ClearFillIndicators();
			}
		}
		return result;
	}

	internal override async System.Threading.Tasks.Task 腔(虷 A_0, 鼟 A_1, int A_2)
	{
		// Tracking waits until A_2 reaches 5, so calls with smaller counts leave the target
		// unchanged.
		if (isFilling && A_2 >= 5)
		{
			await 蝾.谵(A_0, 谵().訧(A_0, A_1, true, true));
			TrackFill(訧(A_1));
		}
	}

	internal override System.Threading.Tasks.Task 艛(虷 A_0, 鼟 A_1)
	{
		if (isFilling)
		{
			return 籕.訧(A_0).訧(new System.Action(() =>
			{
				谵().謮(A_1);
				TrackFill(訧(A_1));
			}));
		}
		return 蝾.iry;
	}

	internal override bool 荢(鼟 A_0)
	{
		return !isFilling || ((坙)this).轊().ꇈ();
	}

	internal override async System.Threading.Tasks.Task<坙> 笪(虷 A_0, 鼟 A_1)
	{
		坙 result = await 蝾.謮<坙>(A_0, base.笪(A_0, A_1));
		if (isFilling)
		{
			覌 view = FillView();
			CellIndex source = view.陻();
			CellIndex target = view.鞂();
			// Source and target are read from FillView before the indicators on every view are
			// cleared.
			ClearFillIndicators();
			訧(긜.謮, 넱.鉟);
			bool applied = await TryApplyRangeAsync(A_0, source, target);
			// Each step runs only if the previous one reported success, and the selection moves to
			// the target range only when both succeed.
			if (applied)
			{
				applied = await 蝾.謮<bool>(A_0, FillSelectionAsync(A_0, source, target, A_1.镴(), A_1.鍦()));
			}
			if (applied)
			{
				SpreadsheetGear.IRange range = 몸.謮(轊(), target);
				SpreadsheetGear.IWorksheetWindowInfo windowInfo = 谵().骗();
				windowInfo.SetSelection(range, windowInfo.ActiveCell, windowInfo.ActiveCellAreaIndex);
				((坙)this).谵().鉟();
				訧(긜.謮 | 긜.谵, 넱.鉟);
			}
			// The fill ends here whether or not it was applied.
			isFilling = false;
			A_1.訧(true);
		}
		谵().馐();
		return result;
	}

	private async System.Threading.Tasks.Task<bool> TryApplyRangeAsync(虷 A_0, CellIndex A_1, CellIndex A_2)
	{
		bool result = false;
		try
		{
			// When the target shares the source's first row and column and extends past it, it is
			// cut to the new cells only; for example, source rows 2-4 and target rows 2-7 become
			// target rows 5-7. When it shares the last row and column, it is cut from the other
			// side; for example, source rows 5-6 and target rows 2-6 become rows 2-4.
			if (A_1.陻() == A_2.陻() && A_1.麳() == A_2.麳())
			{
				if (A_2.镴() > A_1.镴())
				{
					A_2.贼(A_1.镴() + 1);
				}
				else if (A_2.镴() == A_1.镴() && A_2.鶬() > A_1.鶬())
				{
					A_2.轊(A_1.鶬() + 1);
				}
			}
			else if (A_1.镴() == A_2.镴() && A_1.鶬() == A_2.鶬())
			{
				if (A_2.陻() < A_1.陻())
				{
					A_2.谵(A_1.陻() - 1);
				}
				else if (A_2.陻() == A_1.陻() && A_2.麳() < A_1.麳())
				{
					A_2.蹃(A_1.麳() - 1);
				}
			}
			result = 蹃().謮(A_2.陻(), A_2.麳(), A_2.镴(), A_2.鶬(), true);
		}
		catch (System.Exception ex)
		{
			// Any exception is handed to 謮().뷱, so the method returns false instead of throwing.
			await 蝾.谵(A_0, ((坙)this).謮().뷱(A_0, ex));
		}
		return result;
	}

	internal override bool 罆(鼟 A_0)
	{
		return !isFilling || FillView().鑭();
	}

	internal override async System.Threading.Tasks.Task 簱(虷 A_0, bool A_1)
	{
		if (isFilling)
		{
			await 蝾.谵(A_0, A_0.韮(global::虷.ActionKind.谵));
			try
			{
				ClearFillIndicators();
			}
			finally
			{
				// The finally block makes sure 飵 is awaited even if clearing throws, though
				// isFilling then stays set.
				await 蝾.谵(A_0, A_0.飵());
			}
			isFilling = false;
		}
		谵().馐();
	}

	private async System.Threading.Tasks.Task<bool> FillSelectionAsync(虷 A_0, CellIndex A_1, CellIndex A_2, bool A_3, bool A_4)
	{
		if (!A_1.贼(A_2))
		{
			SpreadsheetGear.Commands.Command command = null;
			// There are three cases. When 㤢 is true, a 铙 command over the target is built only if
			// A_4 is false, otherwise the command stays null and false is returned. When A_4 is
			// true, cells are inserted. Otherwise an autofill is run.
			if ((await 蝾.謮<釄>(A_0, 訧(A_0))).㤢())
			{
				if (!A_4)
				{
					SpreadsheetGear.IRange clearRange = 몸.謮(轊(), A_2);
					if (fillVertically)
					{
						command = new 铙.鞂(clearRange);
					}
					else
					{
						command = new 铙.馐(clearRange);
					}
				}
			}
			else if (A_4)
			{
				CellIndex insertIndex = A_2;
				if (fillVertically)
				{
					// The insert covers only the new rows; for example, source rows 3-4 and target
					// rows 3-8 insert rows 5-8.
					if (insertIndex.陻() == A_1.陻())
					{
						insertIndex.贼(A_1.镴() + 1);
					}
					else
					{
						insertIndex.谵(A_1.陻() - 1);
					}
					SpreadsheetGear.IRange insertRows = 몸.謮(轊(), insertIndex);
					command = new SpreadsheetGear.Commands.CommandRange.Insert(insertRows, SpreadsheetGear.InsertShiftDirection.Down);
				}
				else
				{
					if (insertIndex.麳() == A_1.麳())
					{
						insertIndex.轊(A_1.鶬() + 1);
					}
					else
					{
						insertIndex.蹃(A_1.麳() - 1);
					}
					SpreadsheetGear.IRange insertColumns = 몸.謮(轊(), insertIndex);
					command = new SpreadsheetGear.Commands.CommandRange.Insert(insertColumns, SpreadsheetGear.InsertShiftDirection.Right);
				}
			}
			else
			{
				SpreadsheetGear.IRange sourceRange = 몸.謮(轊(), A_1);
				SpreadsheetGear.IRange targetRange = 몸.謮(轊(), A_2);
				SpreadsheetGear.AutoFillType fillType;
				// A single non-formula numeric cell fills as a series and anything else is copied,
				// so one cell holding 1 gives a series while text repeats.
				if (A_3)
				{
					fillType = SpreadsheetGear.AutoFillType.FillCopy;
					if (sourceRange.CellCount == 1L)
					{
						SpreadsheetGear.Advanced.Cells.IValue value = 몸.轊(sourceRange);
						if (value != null && !value.HasFormula && value.Type == SpreadsheetGear.Advanced.Cells.ValueType.Number)
						{
							fillType = SpreadsheetGear.AutoFillType.FillSeries;
						}
					}
				}
				else
				{
					fillType = SpreadsheetGear.AutoFillType.FillDefault;
				}
				command = new 铙.谵(sourceRange, targetRange, fillType);
			}
			if (command != null)
			{
				return await 訧(A_0, command, false);
			}
		}
		return false;
	}

	private void ClearFillIndicators()
	{
		櫞.CellGroup sheetViews = 谵().颉();
		for (int i = 0; i < sheetViews.Count; i++)
		{
			sheetViews[i].삚().鍦();
		}
	}

	private bool SetFillRange(CellIndex A_0)
	{
		bool result = false;
		// 謮 is called only on FillView, or on every view when 뾓() is true. The |= lets every view
		// update and reports whether any one changed.
		bool allViews = 谵().뾓();
		櫞.CellGroup sheetViews = 谵().颉();
		for (int i = 0; i < sheetViews.Count; i++)
		{
			覌 view = sheetViews[i].삚();
			if (allViews || view == FillView())
			{
				result |= view.謮(A_0);
			}
		}
		return result;
	}

	private void TrackFill(鼟 A_0)
	{
		쓾 cellLocator = 颉().ꛫ();
		覌 view = FillView();
		CellIndex sourceRange = view.陻();
		CellIndex targetRange = sourceRange;
		int x = A_0.贼();
		int y = A_0.谵();
		智 cellBounds;
		흘 hitCell = cellLocator.謮(x, y, out cellBounds);
		int row = hitCell.谵();
		int column = hitCell.酘();
		if (cellBounds.轊() > 0)
		{
			// A row outside the source counts only once the position passes its middle. For
			// example, with bounds 100 and 120 the middle is 110, so a row above the source at
			// y=105 is taken in, while at y=115 it moves one row toward the source.
			int rowMiddle = (cellBounds.酘() + cellBounds.謮()) / 2;
			if (row < sourceRange.陻())
			{
				if (y > rowMiddle)
				{
					row++;
				}
			}
			else if (row > sourceRange.镴() && y < rowMiddle)
			{
				row--;
			}
		}
		if (cellBounds.遑() > 0)
		{
			int columnMiddle = (cellBounds.鉟() + cellBounds.贼()) / 2;
			if (column < sourceRange.麳())
			{
				if (x > columnMiddle)
				{
					column++;
				}
			}
			else if (column > sourceRange.鶬() && x < columnMiddle)
			{
				column--;
			}
		}
		智 sourceBounds = view.镴();
		if (!sourceBounds.訧())
		{
			int left = sourceBounds.蹃();
			int top = sourceBounds.谵();
			int right = sourceBounds.贼();
			int bottom = sourceBounds.謮();
			int testX = x;
			int testY = y;
			// Inside the source's horizontal span the fill is vertical, and inside its vertical
			// span it is horizontal. Otherwise it turns horizontal only when the scaled vertical
			// distance is smaller than the horizontal one. When sourceBounds.訧() is true, the
			// previous direction is kept.
			if (testX >= left && testX <= right)
			{
				fillVertically = true;
			}
			else if (testY >= top && testY <= bottom)
			{
				fillVertically = false;
			}
			else
			{
				fillVertically = true;
				double horizontalDistance = ScrollSpeed.訧(((testX < left) ? left : right) - testX);
				if (horizontalDistance > 0.0)
				{
					double verticalDistance = ScrollSpeed.訧(((testY < top) ? top : bottom) - testY);
					if (verticalDistance / horizontalDistance < 1.0)
					{
						fillVertically = false;
					}
				}
			}
		}
		// The target grows along one axis only, and only when the hit cell lies outside it.
		if (!targetRange.遑(row, column))
		{
			if (fillVertically)
			{
				targetRange.贼(System.Math.Min(targetRange.陻(), row));
				targetRange.谵(System.Math.Max(targetRange.镴(), row));
			}
			else
			{
				targetRange.轊(System.Math.Min(targetRange.麳(), column));
				targetRange.蹃(System.Math.Max(targetRange.鶬(), column));
			}
		}
		if (SetFillRange(targetRange))
		{
			訧(긜.謮 | 긜.谵, 넱.鉟);
		}
	}
}
