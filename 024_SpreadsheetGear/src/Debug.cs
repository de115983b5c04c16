using System;
using System.Diagnostics;
using System.Reflection.Emit;
using System.Security.Permissions;

#region Debug
/// <summary>
/// Provides methods for debugging code.
/// Write and Dump methods are only compiled with DEBUG.
/// </summary>
internal class Debug
{
	#region Members

	internal static volatile bool breakForAssert;

	#endregion

	#region Methods

	[Conditional("DEBUG")]
	internal static void Warn(String message)
	{
	}

	[Conditional("DEBUG")]
	internal static void WriteLine(String message)
	{
	}

	/// <summary>
	/// WriteLine with format.
	/// </summary>
	[Conditional("DEBUG")]
	internal static void WriteLine(String format, params Object[] args)
	{
	}

	[Conditional("DEBUG")]
	internal static void Write(String format, params Object[] args)
	{
	}

	[Conditional("DEBUG")]
	internal static void Warn()
	{
	}

	[Conditional("DEBUG")]
	internal static void WriteLine()
	{
	}

	internal static String StackTrace()
	{
		return new StackTrace(1, true).ToString();
	}

	#endregion

	#region Asserts
	#region Inlining

	/// <summary>Throws an AssertionException if the condition is false.</summary>
	/// <param name="condition">The expression to be evaluated.</param>
	internal static void Assert(bool condition)
	{
		if (condition)
			return;

		Assert(null);
	}

	/// <summary>
	/// Not conditional, so the argument is still evaluated in every build while the method does
	/// nothing.
	/// </summary>
	internal static void Warn(bool condition)
	{
	}

	[Conditional("DEBUG")]
	internal static void DebugAssert(bool condition)
	{
		if (condition)
			return;

		Assert(null);
	}

	/// <summary>Throws an AssertionException with the message.</summary>
	/// <remarks>This method should only be called once condition has been determined to 
	/// be false.
	/// </remarks>
	/// <param name="message">The text message that is written with the callstack.</param>
	static private void Assert(String message)
	{
		// Reads the volatile flag so a debugger can watch or break on it; the value does not
		// change the outcome.
		_ = breakForAssert;

		if (message == null)
			throw new AssertionException();
		throw new AssertionException(message);
	}

	public class AssertionException : Exception
	{
		public override String ToString()
		{
			return Message + "\r\n" + stacktrace;
		}

		/// <summary>
		/// Captured when the exception is constructed, skipping the StackTrace helper frame.
		/// </summary>
		String stacktrace = Debug.StackTrace();

		public AssertionException() : base("SG.Diagnostics.Debug.AssertionException")
		{
		}

		public AssertionException(String message) : base("SG.Diagnostics.Debug.AssertionException:" + message)
		{
		}
	}
	#endregion

	/// <summary>
	/// Checks the passed in condition and if false, throws an AssertionException.
	/// </summary>
	/// <param name="condition">The expression to be evaluated.</param>
	internal static void Assert(bool condition, String message)
	{
		if (condition)
			return;

		Assert(message);
	}

	[Conditional("DEBUG")]
	internal static void Warn(bool condition, String message)
	{
		if (condition)
			return;

		Assert(message);
	}
	#endregion

	#region Dump/Break
	[Conditional("DEBUG")]
	internal static void Dump(object value)
	{
	}

	[Conditional("DEBUG")]
	internal static void Dump(object value, bool recurse = false)
	{
	}
	#endregion
}
#endregion
