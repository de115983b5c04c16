// Stand-in for NetOffice's base wrapper (NetOffice.COMObject) and its exceptions. There is no COM
// here: every NetOffice object of this stand-in is a plain .NET object, and Dispose releases nothing.
using System;
using System.Runtime.InteropServices;

namespace NetOffice
{
	/// <summary>Base of the stand-in's Excel, Word and Office objects; disposing one is harmless.</summary>
	public class COMObject : IDisposable
	{
		public void Dispose() { }

		public void Dispose(bool disposeEventBinding) { }
	}
}

namespace NetOffice.Exceptions
{
	/// <summary>Raised by NetOffice when it cannot wrap an object.</summary>
	public class FactoryException : Exception
	{
		public FactoryException(string message) : base(message) { }
	}

	/// <summary>Raised by NetOffice when reading a property of an Office object fails.</summary>
	public class PropertyGetCOMException : COMException
	{
		public PropertyGetCOMException(string message, Exception innerException) : base(message, innerException) { }
	}

	/// <summary>Raised by NetOffice when writing a property of an Office object fails.</summary>
	public class PropertySetCOMException : COMException
	{
		public PropertySetCOMException(string message, Exception innerException) : base(message, innerException) { }
	}
}
