/*
 * Describes number-format editing with three targets: chart, conditional format and cell range.
 * Each target reports whether a format exists (梬) and whether editing is allowed (榳), builds a
 * command with its 謮 change record, and reads the current format, option and defined state. The 謮
 * record keeps the new format and option, and flags which of the two were set.
 */
using System.Runtime.CompilerServices;
using SpreadsheetGear;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Commands;

internal abstract class NumberFormatCommands
{
	internal abstract class 訧
	{
		/// <summary>
		/// The only target whose 檺() returns true. It reads and writes through the 烤 source against
		/// the chart that is active now.
		/// </summary>
		internal class ChartNumberFormatTarget : 訧
		{
			private 烤 formatSource;

			internal ChartNumberFormatTarget(絜 context, 烤 formatSource)
				: base(context)
			{
				this.formatSource = formatSource;
			}

			internal ChartNumberFormatTarget(絜 context, 婊 chartSource)
				: this(context, 烤.謮(chartSource))
			{
			}

			[SpecialName]
			internal override bool 梬()
			{
				return HasNumberFormat();
			}

			[SpecialName]
			internal override bool 榳()
			{
				return base.谵().izv() && 梬();
			}

			[SpecialName]
			internal override bool 檺()
			{
				return true;
			}

			internal override void 毁(out Command command, out 謮 changes)
			{
				鋋.ChartNumberFormatCommand formatCommand = new 鋋.ChartNumberFormatCommand(GetChart(), formatSource);
				command = formatCommand;
				changes = formatCommand.訧();
			}

			internal override void 泈(out string numberFormat, out bool option, out bool defined)
			{
				// With no active chart, it reports a null format, false option and not defined, so
				// 梬() and 榳() turn false.
				if (IsChartActive())
				{
					formatSource.訧(GetChart(), out numberFormat, out option, out defined);
				}
				else
				{
					numberFormat = null;
					option = false;
					defined = false;
				}
			}

			[SpecialName]
			private IChart GetChart()
			{
				return base.谵().㜔();
			}

			[SpecialName]
			private bool IsChartActive()
			{
				return base.谵().쟋();
			}

			/// <summary>
			/// True only when 泈 yields a non-null format string. An inactive chart, or a source
			/// that returns null, gives false.
			/// </summary>
			[SpecialName]
			private bool HasNumberFormat()
			{
				泈(out var numberFormat, out var _, out var _);
				if (numberFormat == null)
				{
					return false;
				}
				return true;
			}
		}

		/// <summary>
		/// 梬() is true whenever a condition object is held, and editing is gated by the validator's
		/// 팘(), the same check the range target uses.
		/// </summary>
		internal class FormatConditionNumberFormatTarget : 訧
		{
			private IFormatCondition formatCondition;

			internal FormatConditionNumberFormatTarget(絜 context, IFormatCondition formatCondition)
				: base(context)
			{
				this.formatCondition = formatCondition;
			}

			[SpecialName]
			internal override bool 梬()
			{
				if (formatCondition != null)
				{
					return true;
				}
				return false;
			}

			[SpecialName]
			internal override bool 榳()
			{
				return base.谵().팘();
			}

			internal override void 毁(out Command command, out 謮 changes)
			{
				铙.긜 formatCommand = new 铙.긜(GetRange(), formatCondition);
				command = formatCommand;
				changes = formatCommand.訧();
			}

			/// <summary>
			/// The option is always false here. defined is true only when the condition's
			/// NumberFormat is non-null.
			/// </summary>
			internal override void 泈(out string numberFormat, out bool option, out bool defined)
			{
				numberFormat = formatCondition.NumberFormat;
				option = false;
				defined = numberFormat != null;
			}

			[SpecialName]
			private IRange GetRange()
			{
				return 谵().jai();
			}
		}

		/// <summary>
		/// Edits the validator's current range. Whether a format exists comes from 슨(), and defined
		/// comes from the range's NumberFormatDefined.
		/// </summary>
		internal class RangeNumberFormatTarget : 訧
		{
			internal RangeNumberFormatTarget(絜 context)
				: base(context)
			{
			}

			[SpecialName]
			internal override bool 梬()
			{
				return base.谵().슨();
			}

			[SpecialName]
			internal override bool 榳()
			{
				return base.谵().팘();
			}

			internal override void 毁(out Command command, out 謮 changes)
			{
				铙.눸 formatCommand = new 铙.눸(GetRange());
				command = formatCommand;
				changes = formatCommand.訧();
			}

			internal override void 泈(out string numberFormat, out bool option, out bool defined)
			{
				numberFormat = GetRange().NumberFormat;
				option = false;
				defined = GetRange().NumberFormatDefined;
			}

			[SpecialName]
			private IRange GetRange()
			{
				return base.谵().jai();
			}
		}

		private 絜 context;

		[SpecialName]
		internal abstract bool 梬();

		[SpecialName]
		internal abstract bool 榳();

		internal abstract void 毁(out Command command, out 謮 changes);

		internal abstract void 泈(out string numberFormat, out bool option, out bool defined);

		internal 訧(絜 context)
		{
			this.context = context;
		}

		/// <summary>
		/// Each call reads the active validator again through the command manager, so no validator
		/// is cached in a target.
		/// </summary>
		[SpecialName]
		internal 釄 谵()
		{
			return 謮().ActiveValidator;
		}

		[SpecialName]
		internal CommandManager 謮()
		{
			return GetContext().륩();
		}

		[SpecialName]
		internal virtual bool 檺()
		{
			return false;
		}

		[SpecialName]
		internal 絜 GetContext()
		{
			return context;
		}
	}

	internal class 謮
	{
		/// <summary>
		/// Bit flags combined with |=; both bits can be set at once (value 3).
		/// </summary>
		private enum NumberFormatChanges
		{
			None = 0,
			NumberFormat = 1,
			Option = 2
		}

		private string format;

		private bool option;

		private NumberFormatChanges changes;

		internal 謮()
		{
			changes = NumberFormatChanges.None;
		}

		[SpecialName]
		internal string 蹃()
		{
			return "Format Number Format";
		}

		[SpecialName]
		internal string 贼()
		{
			return format;
		}

		/// <summary>
		/// Null or empty input is stored as "General"; for example, passing "" leaves the format at
		/// "General" and sets the NumberFormat bit. No method in this class clears the bits again.
		/// </summary>
		[SpecialName]
		internal void 訧(string numberFormat)
		{
			if (numberFormat == null || numberFormat.Length == 0)
			{
				numberFormat = "General";
			}
			format = numberFormat;
			changes |= NumberFormatChanges.NumberFormat;
		}

		[SpecialName]
		internal bool 谵()
		{
			return option;
		}

		/// <summary>
		/// Sets the Option bit even when the value is unchanged, so assigning false still counts as
		/// a change.
		/// </summary>
		[SpecialName]
		internal void 訧(bool value)
		{
			option = value;
			changes |= NumberFormatChanges.Option;
		}

		[SpecialName]
		internal bool IsNumberFormatChanged()
		{
			return (changes & NumberFormatChanges.NumberFormat) != 0;
		}

		[SpecialName]
		internal bool 訧()
		{
			return (changes & NumberFormatChanges.Option) != 0;
		}
	}
}
