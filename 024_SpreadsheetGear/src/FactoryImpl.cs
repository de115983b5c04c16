using System;
using SpreadsheetGear;
using SG = SpreadsheetGear;

#region FactoryImpl
/// <summary>
/// Single shared instance; its construction through the Factory base constructor is what registers
/// it as the default factory.
/// </summary>
internal class FactoryImpl : SG.Factory, IWorkbookFactory, SG.IFactory
{
	/// <summary>
	/// Returns the shared instance; touching Instance is enough to run the base constructor that
	/// registers it.
	/// </summary>
	internal static IWorkbookFactory Create()
	{
		return Instance;
	}

	internal static IWorkbookSet NewWorkbookSet()
	{
		return Create().CreateWorkbookSet();
	}

	internal static IWorkbookSet NewWorkbookSet(System.Globalization.CultureInfo cultureInfo)
	{
		return Create().CreateWorkbookSet(cultureInfo);
	}

	/// <summary>
	/// Private so that Instance stays the only FactoryImpl.
	/// </summary>
	private FactoryImpl()
	{
	}

	#region Static methods that create instances/objects
	/// <summary>Creates a single <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
	/// <returns>A new <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within a <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</returns>
	IWorkbook IWorkbookFactory.CreateWorkbook()
	{
		CheckFramework();
		// Each call builds a new NameBuilderContext, so every workbook gets its own workbook set.
		return new NameBuilderContext().GetWorkbooks().Add();
	}

	/// <summary>Creates a single <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
	/// <returns>A new <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within a <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</returns>
	IWorkbook IWorkbookFactory.CreateWorkbook(System.Globalization.CultureInfo cultureInfo)
	{
		CheckFramework();
		return new NameBuilderContext(cultureInfo).GetWorkbooks().Add();
	}

	/// <summary>Creates a single <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
	/// <returns>A new <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within a <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</returns>
	IWorkbook IWorkbookFactory.CreateWorkbook(String filename)
	{
		CheckFramework();
		// Opens the file in a fresh workbook set; any failure from Open reaches the caller
		// unchanged.
		return new NameBuilderContext().GetWorkbooks().Open(filename);
	}

	/// <summary>Creates a single <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
	/// <returns>A new <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within a <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</returns>
	IWorkbook IWorkbookFactory.CreateWorkbook(String filename, System.Globalization.CultureInfo cultureInfo)
	{
		CheckFramework();
		return new NameBuilderContext(cultureInfo).GetWorkbooks().Open(filename);
	}

	/// <summary>Creates an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
	/// <returns>A new empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</returns>
	IWorkbookSet IWorkbookFactory.CreateWorkbookSet()
	{
		CheckFramework();
		return new NameBuilderContext();
	}

	/// <summary>Creates an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
	/// <returns>A new empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</returns>
	IWorkbookSet IWorkbookFactory.CreateWorkbookSet(System.Globalization.CultureInfo cultureInfo)
	{
		CheckFramework();
		return new NameBuilderContext(cultureInfo);
	}

	/// <summary>
	/// Created on first use of FactoryImpl; its base constructor runs the default-factory
	/// registration.
	/// </summary>
	static internal readonly FactoryImpl Instance = new FactoryImpl();
	#endregion
}
#endregion
