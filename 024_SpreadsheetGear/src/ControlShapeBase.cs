/*
 * Wraps a form-control shape and reads its settings (value, list index, min, max, small and large
 * change) from the control format taken from the base shape's 骗(). Setting a value or list index
 * does nothing when it is unchanged. When the control has a linked cell, the change is wrapped in
 * a command and dispatched through the owner's 轊(); otherwise it is written straight to the
 * format. Exceptions in these setters are routed to 뼜. Reset clears the owner, after which 轊() and
 * 謮() return null.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Shapes;
using 䪙.ShapeImpl;

internal abstract class ControlShapeBase : 簍
{
	/// <summary>
	/// Can be null, and is set to null by Reset; 轊() and 謮() check for that.
	/// </summary>
	private 猖 owner;

	private int controlIndex;

	[SpecialName]
	internal abstract void 돏(낖 state);

	internal ControlShapeBase(猖 owner, 茾.Clock clock, int controlIndex)
		: base(clock)
	{
		this.owner = owner;
		this.controlIndex = controlIndex;
	}

	[SpecialName]
	internal double GetLargeChange()
	{
		return 馐().LargeChange;
	}

	[SpecialName]
	internal int GetListIndex()
	{
		return 馐().ListIndex;
	}

	/// <summary>
	/// With a linked cell the new index becomes a 铙.뙔 command rather than a direct write to
	/// ListIndex. Without one, ListIndex is set in place and 蝾.iry is returned.
	/// </summary>
	internal Task 訧(虷 operation, int listIndex)
	{
		try
		{
			ControlFormatImpl controlFormat = 颉();
			if (controlFormat.ListIndex != listIndex)
			{
				IRange linkedCell = controlFormat.謮();
				if (linkedCell != null)
				{
					铙.뙔 listIndexCommand = new 铙.뙔(linkedCell, controlFormat, listIndex);
					return 訧(operation, (Command)listIndexCommand);
				}
				controlFormat.ListIndex = listIndex;
			}
		}
		catch (Exception exception)
		{
			// This also catches a failed cast in 颉() and any error from the command's constructor.
			return 蝾.谵(operation, 뼜(operation, exception));
		}
		return 蝾.iry;
	}

	[SpecialName]
	internal double 龺()
	{
		return 馐().Max;
	}

	[SpecialName]
	internal double 麳()
	{
		return 馐().Min;
	}

	[SpecialName]
	internal double 鶬()
	{
		return 馐().SmallChange;
	}

	[SpecialName]
	internal virtual double GetValue()
	{
		return 馐().Value;
	}

	/// <summary>
	/// Same flow as the list-index setter, but it builds a 铙.띛 command. Values are compared for
	/// exact double equality, so 0.1 and 0.1000001 count as different.
	/// </summary>
	internal virtual Task 訧(虷 operation, double value)
	{
		try
		{
			ControlFormatImpl controlFormat = 颉();
			if (controlFormat.Value != value)
			{
				IRange linkedCell = controlFormat.謮();
				if (linkedCell != null)
				{
					铙.띛 valueCommand = new 铙.띛(linkedCell, controlFormat, value);
					return 訧(operation, (Command)valueCommand);
				}
				controlFormat.Value = value;
			}
		}
		catch (Exception exception)
		{
			return 蝾.谵(operation, 뼜(operation, exception));
		}
		return 蝾.iry;
	}

	[SpecialName]
	internal CommandHost 鲥()
	{
		return 贼().ꛫ();
	}

	[SpecialName]
	internal bool 鮞()
	{
		return 轊() != null;
	}

	[SpecialName]
	internal bool 骗()
	{
		return 謮() != null;
	}

	[SpecialName]
	internal IControlFormat 馐()
	{
		return base.骗().InternalControlFormat;
	}

	/// <summary>
	/// Casts the interface returned by 馐() to the concrete type, because the setters need 謮() and
	/// writable properties.
	/// </summary>
	[SpecialName]
	internal ControlFormatImpl 颉()
	{
		return (ControlFormatImpl)馐();
	}

	[SpecialName]
	internal int 陻()
	{
		return controlIndex;
	}

	[SpecialName]
	internal 猖 镴()
	{
		return owner;
	}

	[SpecialName]
	internal 瘫 轊()
	{
		if (owner == null)
		{
			return null;
		}
		return owner.鑭();
	}

	[SpecialName]
	internal 絜 贼()
	{
		return 轊().馐();
	}

	[SpecialName]
	internal virtual bool 럫()
	{
		return true;
	}

	[SpecialName]
	internal bool 谵()
	{
		䓛 source = 謮();
		return source != null && source.쟋();
	}

	[SpecialName]
	internal 䓛 謮()
	{
		// Yields null when the owner has been reset, so 骗() and 谵() then report false.
		return owner?.鉟();
	}

	/// <summary>
	/// Because of the Conditional attribute, calls to this method are removed from builds without
	/// DEBUG defined.
	/// </summary>
	[Conditional("DEBUG")]
	internal void 訧()
	{
		骗();
	}

	/// <summary>
	/// Runs only when 럫() is true; the base class always allows it, and subclasses may override
	/// that. The 谵() check on the 痣 view decides whether 돏 gets 낖.謮 or 낖.贼.
	/// </summary>
	internal virtual void Refresh()
	{
		if (럫())
		{
			if (((痣)this).谵())
			{
				돏(낖.謮);
				return;
			}
			돏(낖.贼);
		}
	}

	/// <summary>
	/// Returns true at once when 鉟() on the 贼() context is false. Otherwise it saves the command
	/// host's 鞂() state, sets it to false for the awaited call, and restores it in finally, even if
	/// an exception is thrown. A false result triggers 뾓 on the 謮() source.
	/// </summary>
	internal async Task<bool> 訧(虷 operation)
	{
		if (!((륩)贼()).鉟())
		{
			return true;
		}
		bool previousState = 鲥().鞂();
		try
		{
			鲥().谵(false);
			bool result = await 蝾.謮<bool>(operation, 鲥().谵(operation));
			if (!result)
			{
				((IChangeNotifier)謮()).뾓();
			}
			return result;
		}
		finally
		{
			鲥().谵(previousState);
		}
	}

	internal override void Reset()
	{
		owner = null;
		base.Reset();
	}

	/// <summary>
	/// A command is dispatched only when base ꏖ() is false and an owner-derived 轊() exists;
	/// otherwise 蝾.iry is returned.
	/// </summary>
	internal Task 訧(虷 operation, Command command)
	{
		if (!base.ꏖ() && 鮞())
		{
			return 轊().訧(operation, command, false);
		}
		return 蝾.iry;
	}

	internal 智 訧(bool flag, out int count)
	{
		智 result = 镴().颉().蹃(base.鲥(), 陻(), flag, out count);
		// Takes 3 off the count and clamps it at zero; for example 5 becomes 2, and 2 becomes 0.
		count = Math.Max(count - 3, 0);
		return result;
	}

	internal virtual Task 뼜(虷 operation, Exception exception)
	{
		return 蝾.谵(operation, 訧(operation, exception));
	}

	internal Task 訧(虷 operation, Exception exception)
	{
		if (!base.ꏖ() && 骗())
		{
			return 蝾.谵(operation, 贼().뷱(operation, exception));
		}
		return 蝾.iry;
	}

	/// <summary>
	/// Does nothing when there is no source. The wrapper checks identity again at call time, so if
	/// the owner's source has changed or the owner was reset, the handler is skipped.
	/// </summary>
	internal void 訧(虷.OperationKind kind, Action<虷> handler)
	{
		䓛 source = 謮();
		if (source != null)
		{
			source.뺌(kind, delegate(虷 operation)
			{
				if (ReferenceEquals(source, 謮()))
				{
					handler(operation);
				}
			});
		}
	}
}
