using System;

namespace SpreadsheetGear
{
	#region Factory
	/// <summary>
	/// Factory provides static access to new workbook sets and workbooks, which are created
	/// by the default factory.
	/// </summary>
	public abstract class Factory
	{
		/// <summary>
		/// Holds the first IWorkbookFactory constructed or the one passed to SetDefaultFactory;
		/// null until then or after ResetDefaults.
		/// </summary>
		private static IWorkbookFactory _defaultFactory;

		/// <summary>
		/// Any derived instance that also implements IWorkbookFactory registers itself as the
		/// default, but only when no default exists yet and changes are still allowed.
		/// </summary>
		internal Factory()
		{
			IWorkbookFactory factory = this as IWorkbookFactory;
			if (factory != null)
			{
				lock (_defaultFactoryLock)
				{
					if (_defaultFactory == null && _defaultFactoryAllowChanges)
						_defaultFactory = factory;
				}
			}
		}

		internal static void ResetDefaults()
		{
			lock (_defaultFactoryLock)
			{
				_defaultFactory = null;
				_defaultFactoryAllowChanges = true;
			}
		}

		internal static bool AllowDefaultFactoryChanges
		{
			get { return _defaultFactoryAllowChanges; }
		}

		/// <summary>
		/// Once called with allowChanges false, every later call throws, so the choice made then is
		/// final until ResetDefaults.
		/// </summary>
		internal static void SetDefaultFactory(IWorkbookFactory factory, bool allowChanges = true)
		{
			lock (_defaultFactoryLock)
			{
				if (!_defaultFactoryAllowChanges)
					throw new InvalidOperationException("SetDefaultFactory has previously been called with allowChanges == false.");
				_defaultFactory = factory;
				_defaultFactoryAllowChanges = allowChanges;
			}
		}

		/// <summary>
		/// Lazily registers FactoryImpl through its static instance when no default is set; if
		/// changes are locked with a null factory, this returns null.
		/// </summary>
		internal static IFactory GetDefaultFactory()
		{
			// Unlocked check first so the common path avoids the lock; the lock only guards the
			// lazy creation.
			if (_defaultFactory == null)
			{
				lock (_defaultFactoryLock)
				{
					if (_defaultFactoryAllowChanges)
						FactoryImpl.Create();
				}
			}
			return _defaultFactory;
		}

		/// <summary>
		/// Used by the public Get methods so that a locked null default fails with a clear message
		/// instead of a null reference.
		/// </summary>
		internal static IWorkbookFactory GetDefaultFactoryThrowIfInvalid()
		{
			if (_defaultFactory == null)
			{
				lock (_defaultFactoryLock)
				{
					if (!_defaultFactoryAllowChanges)
						throw new InvalidOperationException("Static SpreadsheetGear.Factory GetWorkbookSet and GetWorkbook methods are invalid after calling SetDefaultFactory with factory == null and allowChanges == false.");
					GetDefaultFactory();
				}
			}
			return _defaultFactory;
		}

		public static void CheckFramework()
		{
		}

		#region Static methods that create instances/objects
		/// <summary>Creates a single <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
		/// <returns>A new <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within a <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see> instance.</returns>
		public static IWorkbook GetWorkbook()
		{
			return GetDefaultFactoryThrowIfInvalid().CreateWorkbook();
		}

		/// <summary>Creates a single <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
		/// <returns>A new <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within a <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see> instance.</returns>
		public static IWorkbook GetWorkbook(System.Globalization.CultureInfo cultureInfo)
		{
			return GetDefaultFactoryThrowIfInvalid().CreateWorkbook(cultureInfo);
		}

		/// <summary>Creates a single <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
		/// <returns>A new <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within a <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see> instance.</returns>
		public static IWorkbook GetWorkbook(String filename)
		{
			return GetDefaultFactoryThrowIfInvalid().CreateWorkbook(filename);
		}

		/// <summary>Creates a single <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
		/// <returns>A new <see cref="T:SpreadsheetGear.IWorkbook">IWorkbook</see> within a <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see> instance.</returns>
		public static IWorkbook GetWorkbook(String filename, System.Globalization.CultureInfo cultureInfo)
		{
			return GetDefaultFactoryThrowIfInvalid().CreateWorkbook(filename, cultureInfo);
		}

		/// <summary>Creates an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
		/// <returns>A new empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see> instance.</returns>
		public static IWorkbookSet GetWorkbookSet()
		{
			return GetDefaultFactoryThrowIfInvalid().CreateWorkbookSet();
		}

		/// <summary>Creates an empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see>.</summary>
		/// <returns>A new empty <see cref="T:SpreadsheetGear.IWorkbookSet">IWorkbookSet</see> instance.</returns>
		public static IWorkbookSet GetWorkbookSet(System.Globalization.CultureInfo cultureInfo)
		{
			return GetDefaultFactoryThrowIfInvalid().CreateWorkbookSet(cultureInfo);
		}

		/// <summary>
		/// Starts true so the first caller or constructor may set the default.
		/// </summary>
		static private bool _defaultFactoryAllowChanges = true;
		static private readonly object _defaultFactoryLock = new object();
		#endregion
	}
	#endregion
}
