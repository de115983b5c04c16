/*
 * Describes line-format editing in two parts. The 訧 targets report whether a chart element or the
 * current shapes can be edited, build a command together with its 謮 change record, and read the
 * current line state. The 謮 record holds a visibility mode, a bitmask of changed parts and the new
 * values. Its 訧(ILineFormat) writes only the flagged parts to a line format. The change record is
 * taken from the command that 暞 builds, so it belongs to that command and is not created
 * separately.
 */
using System.Runtime.CompilerServices;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Shapes;

internal abstract class LineFormatCommands
{
	internal abstract class 訧
	{
		/// <summary>
		/// Edits a chart element's line. 掉() is true only for this target. 撐() is true while a
		/// chart format can be resolved, and 斗() also requires the validator's izx().
		/// </summary>
		internal class ChartLineFormatTarget : 訧
		{
			private 烤 formatSource;

			internal ChartLineFormatTarget(絜 context, 烤 formatSource)
				: base(context)
			{
				this.formatSource = formatSource;
			}

			/// <summary>
			/// Derives the format source from the chart source through 烤.謮 and then uses the main
			/// constructor.
			/// </summary>
			internal ChartLineFormatTarget(絜 context, 婊 chartSource)
				: this(context, 烤.謮(chartSource))
			{
			}

			[SpecialName]
			internal override bool 掉()
			{
				return true;
			}

			[SpecialName]
			internal override bool 撐()
			{
				return HasChartFormat();
			}

			[SpecialName]
			internal override bool 斗()
			{
				return base.谵().izx() && 撐();
			}

			/// <summary>
			/// Builds the command from the chart and format current at call time. The change record
			/// comes from that command's own 訧().
			/// </summary>
			internal override void 暞(out Command command, out 謮 changes)
			{
				鋋.ChartLineFormatCommand lineCommand = new 鋋.ChartLineFormatCommand(GetChart(), GetChartFormat());
				command = lineCommand;
				changes = lineCommand.訧();
			}

			/// <summary>
			/// Extended adapters supply weight, flag and the defined state. A plain
			/// ShapeLineFormatAdapter supplies weight and flag, and its state is treated as
			/// defined. isLine is always false here. visibleDefined is true only when the adapter's
			/// state is defined and the line's VisibleDefined is true.
			/// </summary>
			internal override void 枥(out ILineFormat lineFormat, out double weight, out bool flag, out bool visibleDefined, out bool isLine)
			{
				IChartFormat chartFormat = GetChartFormat();
				lineFormat = chartFormat.Line;
				object obj = chartFormat;
				bool defined;
				if (obj is ShapeLineFormatAdapter.ShapeLineFormatExtended extended)
				{
					weight = extended.鉟();
					flag = extended.鑭();
					defined = extended.鍦();
				}
				else
				{
					ShapeLineFormatAdapter adapter = (ShapeLineFormatAdapter)obj;
					weight = adapter.鲥();
					flag = adapter.ꇈ();
					defined = true;
				}
				isLine = false;
				visibleDefined = defined && lineFormat.VisibleDefined;
			}

			/// <summary>
			/// Returns null while no chart is active, which makes both 撐() and 斗() false.
			/// </summary>
			[SpecialName]
			private IChartFormat GetChartFormat()
			{
				if (IsChartActive())
				{
					return formatSource.鶬(GetChart());
				}
				return null;
			}

			[SpecialName]
			private IChart GetChart()
			{
				return base.谵().㜔();
			}

			[SpecialName]
			private bool HasChartFormat()
			{
				return GetChartFormat() != null;
			}

			[SpecialName]
			private bool IsChartActive()
			{
				return base.谵().쟋();
			}
		}

		/// <summary>
		/// Edits the line of the shapes taken from the active validator. 撐() needs 삚() and the 磸.鞂
		/// bit set in ꇈ().
		/// </summary>
		internal class ShapeLineFormatTarget : 訧
		{
			internal ShapeLineFormatTarget(絜 context)
				: base(context)
			{
			}

			[SpecialName]
			internal override bool 撐()
			{
				return 谵().삚() && (谵().ꇈ() & 磸.鞂) != 0;
			}

			[SpecialName]
			internal override bool 斗()
			{
				return base.谵().턊();
			}

			internal override void 暞(out Command command, out 謮 changes)
			{
				雧.酘 shapeCommand = new 雧.酘(GetShapes());
				command = shapeCommand;
				changes = shapeCommand.訧();
			}

			/// <summary>
			/// Unlike the chart target, weight is fixed at 2.0 and flag at false. isLine is true
			/// only when the shape range's ShapeType is Line.
			/// </summary>
			internal override void 枥(out ILineFormat lineFormat, out double weight, out bool flag, out bool visibleDefined, out bool isLine)
			{
				lineFormat = GetShapes().Line;
				weight = 2.0;
				flag = false;
				visibleDefined = lineFormat.VisibleDefined;
				isLine = GetShapes().ShapeType == ShapeType.Line;
			}

			[SpecialName]
			private IShapeRange GetShapes()
			{
				return 笆.訧(base.谵().ꃁ());
			}
		}

		/// <summary>
		/// Each call to 谵() reads the validator through this context, so the flags always reflect
		/// the validator active at that moment.
		/// </summary>
		private 絜 context;

		[SpecialName]
		internal abstract bool 撐();

		[SpecialName]
		internal abstract bool 斗();

		internal abstract void 暞(out Command command, out 謮 changes);

		internal abstract void 枥(out ILineFormat lineFormat, out double weight, out bool flag, out bool visibleDefined, out bool isLine);

		internal 訧(絜 context)
		{
			this.context = context;
		}

		[SpecialName]
		internal 釄 谵()
		{
			return 謮().ActiveValidator;
		}

		/// <summary>
		/// Defaults to false; only ChartLineFormatTarget overrides it, returning true.
		/// </summary>
		[SpecialName]
		internal virtual bool 掉()
		{
			return false;
		}

		[SpecialName]
		internal CommandManager 謮()
		{
			return GetContext().륩();
		}

		[SpecialName]
		internal 絜 GetContext()
		{
			return context;
		}
	}

	/// <summary>
	/// Starts in visibility mode 뫜.贼 with an empty change mask (맕.訧). In that state 訧(ILineFormat)
	/// changes nothing.
	/// </summary>
	internal class 謮
	{
		private 뫜 visibility;

		private 맕 changedParts;

		private 䶮 lineColor;

		private LineDashStyle lineDashStyle;

		private double lineTransparency;

		private double lineWeight;

		private ArrowheadStyle beginStyle;

		private ArrowheadWidth beginWidth;

		private ArrowheadLength beginLength;

		private ArrowheadStyle endStyle;

		private ArrowheadWidth endWidth;

		private ArrowheadLength endLength;

		internal 謮()
		{
			visibility = 뫜.贼;
			changedParts = 맕.訧;
		}

		[SpecialName]
		internal string 镴()
		{
			return "Format Line";
		}

		[SpecialName]
		internal bool 鑭()
		{
			return visibility == 뫜.訧;
		}

		/// <summary>
		/// Only modes 뫜.谵 and 뫜.謮 touch the format. 뫜.贼 and 뫜.訧 leave it as it is. In mode 谵,
		/// Visible is set to true first and then each property whose bit is set is written. Begin
		/// and end sizes write length and width together under one bit.
		/// </summary>
		internal void 訧(ILineFormat lineFormat)
		{
			switch (visibility)
			{
			case 뫜.谵:
				lineFormat.Visible = true;
				if (IsColorChanged())
				{
					((埴)(object)lineFormat.ForeColor).땍(lineColor);
				}
				if (IsDashStyleChanged())
				{
					lineFormat.DashStyle = lineDashStyle;
				}
				if (IsTransparencyChanged())
				{
					lineFormat.Transparency = lineTransparency;
				}
				if (IsWeightChanged())
				{
					lineFormat.Weight = lineWeight;
				}
				if (IsBeginStyleChanged())
				{
					lineFormat.BeginArrowheadStyle = beginStyle;
				}
				if (IsBeginSizeChanged())
				{
					lineFormat.BeginArrowheadLength = beginLength;
					lineFormat.BeginArrowheadWidth = beginWidth;
				}
				if (IsEndStyleChanged())
				{
					lineFormat.EndArrowheadStyle = endStyle;
				}
				if (IsEndSizeChanged())
				{
					lineFormat.EndArrowheadLength = endLength;
					lineFormat.EndArrowheadWidth = endWidth;
				}
				break;
			case 뫜.謮:
				lineFormat.Visible = false;
				break;
			}
		}

		/// <summary>
		/// Switches to mode 뫜.訧, which 鑭() reports, and clears the mask, so a later apply writes
		/// nothing.
		/// </summary>
		internal void 鍦()
		{
			visibility = 뫜.訧;
			changedParts = 맕.訧;
		}

		/// <summary>
		/// Mode 뫜.謮 makes the next apply set Visible to false. The cleared mask means no other
		/// property is written.
		/// </summary>
		internal void 鉟()
		{
			visibility = 뫜.謮;
			changedParts = 맕.訧;
		}

		/// <summary>
		/// Puts the record in mode 뫜.谵. The parts mask decides which stored values are written
		/// later. Arrowhead values come only from the arrowhead overload, and they are written only
		/// when their bits are present in this mask.
		/// </summary>
		internal void 訧(맕 parts, 䶮 color, LineDashStyle dashStyle, double transparency, double weight)
		{
			visibility = 뫜.谵;
			changedParts = parts;
			lineColor = color;
			lineDashStyle = dashStyle;
			lineTransparency = transparency;
			lineWeight = weight;
		}

		/// <summary>
		/// Splits each preset into a width and a length with the static helper, first for the begin
		/// end and then for the end.
		/// </summary>
		internal void 訧(ArrowheadStyle beginArrowheadStyle, ArrowheadPreset beginPreset, ArrowheadStyle endArrowheadStyle, ArrowheadPreset endPreset)
		{
			訧(beginPreset, out var width, out var length);
			beginStyle = beginArrowheadStyle;
			beginWidth = width;
			beginLength = length;
			訧(endPreset, out width, out length);
			endStyle = endArrowheadStyle;
			endWidth = width;
			endLength = length;
		}

		/// <summary>
		/// Maps a preset onto a 3-by-3 grid of width and length. Any preset without its own case
		/// falls to default, which gives Medium and Medium. For example, 遑 gives Wide and Short,
		/// and 轊 gives Medium and Long.
		/// </summary>
		internal static void 訧(ArrowheadPreset preset, out ArrowheadWidth width, out ArrowheadLength length)
		{
			switch (preset)
			{
			case ArrowheadPreset.訧:
				width = ArrowheadWidth.Narrow;
				length = ArrowheadLength.Short;
				break;
			case ArrowheadPreset.謮:
				width = ArrowheadWidth.Narrow;
				length = ArrowheadLength.Medium;
				break;
			case ArrowheadPreset.谵:
				width = ArrowheadWidth.Narrow;
				length = ArrowheadLength.Long;
				break;
			case ArrowheadPreset.贼:
				width = ArrowheadWidth.Medium;
				length = ArrowheadLength.Short;
				break;
			default:
				width = ArrowheadWidth.Medium;
				length = ArrowheadLength.Medium;
				break;
			case ArrowheadPreset.轊:
				width = ArrowheadWidth.Medium;
				length = ArrowheadLength.Long;
				break;
			case ArrowheadPreset.遑:
				width = ArrowheadWidth.Wide;
				length = ArrowheadLength.Short;
				break;
			case ArrowheadPreset.酘:
				width = ArrowheadWidth.Wide;
				length = ArrowheadLength.Medium;
				break;
			case ArrowheadPreset.鉟:
				width = ArrowheadWidth.Wide;
				length = ArrowheadLength.Long;
				break;
			}
		}

		[SpecialName]
		private bool IsColorChanged()
		{
			// Each of these checks tests one bit of changedParts. Several can be true at once, and
			// apply writes each matching part independently.
			return (changedParts & 맕.謮) != 0;
		}

		[SpecialName]
		private bool IsDashStyleChanged()
		{
			return (changedParts & 맕.谵) != 0;
		}

		[SpecialName]
		private bool IsTransparencyChanged()
		{
			return (changedParts & 맕.贼) != 0;
		}

		[SpecialName]
		private bool IsWeightChanged()
		{
			return (changedParts & 맕.蹃) != 0;
		}

		[SpecialName]
		private bool IsBeginStyleChanged()
		{
			return (changedParts & 맕.轊) != 0;
		}

		[SpecialName]
		private bool IsBeginSizeChanged()
		{
			return (changedParts & 맕.遑) != 0;
		}

		[SpecialName]
		private bool IsEndStyleChanged()
		{
			return (changedParts & 맕.酘) != 0;
		}

		[SpecialName]
		private bool IsEndSizeChanged()
		{
			return (changedParts & 맕.鉟) != 0;
		}
	}
}
