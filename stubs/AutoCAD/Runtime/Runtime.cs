// Stand-in for Autodesk.AutoCAD.Runtime (AutoCAD .NET API): command and LISP attributes, the extension-application
// interface, errors, and the module loader.
using System;

namespace Autodesk.AutoCAD.Runtime
{
    [Flags]
    public enum CommandFlags { Modal = 0, Transparent = 1, UsePickSet = 2, Redraw = 4, NoPerspective = 8, NoMultiple = 16, NoTileMode = 32, NoPaperSpace = 64, NoOem = 256, Undefined = 512, InProgress = 1024, Defun = 2048, NoNewStack = 65536, NoInternalLock = 131072, DocReadLock = 524288, DocExclusiveLock = 1048576, Session = 2097152, Interruptible = 4194304, NoHistory = 8388608, NoUndoMarker = 16777216, NoBlockEditor = 33554432 }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName) : this(null, globalName, CommandFlags.Modal) { }
        public CommandMethodAttribute(string globalName, CommandFlags flags) : this(null, globalName, flags) { }
        public CommandMethodAttribute(string groupName, string globalName, CommandFlags flags) { GroupName = groupName; GlobalName = globalName; Flags = flags; }
        public string GroupName { get; }
        public string GlobalName { get; }
        public CommandFlags Flags { get; }
    }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class LispFunctionAttribute : Attribute
    {
        public LispFunctionAttribute(string globalName) { GlobalName = globalName; }
        public string GlobalName { get; }
    }

    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    public enum LispDataType { None = 5000, Double = 5001, Point2d = 5002, Int16 = 5003, Angle = 5004, Text = 5005, SelectionSet = 5007, ObjectId = 5006, Orientation = 5008, Point3d = 5009, Int32 = 5010, Void = 5014, ListBegin = 5016, ListEnd = 5017, DottedPair = 5018, Nil = 5019, T_atom = 5021 }

    public enum ErrorStatus
    {
        OK = 0, NotImplementedYet = 1, FileNotFound = 6, NotApplicable = 2, InvalidInput = 3, InvalidExtents = 18, KeyNotFound = 26, DuplicateRecordName = 54,
        NullObjectId = 61, WasErased = 84, NotInDatabase = 91, WrongDatabase = 100, UnknownHandle = 111, PointNotOnEntity = 98,
        RegappIdNotFound = 113, NoDatabase = 120, UserBreak = 128, InvalidIndex = 160, NotThatKindOfClass = 162, CannotScaleNonUniformly = 170
    }

    public class Exception : System.Exception
    {
        public Exception() : this(ErrorStatus.NotApplicable) { }
        public Exception(ErrorStatus status) : base(status.ToString()) { ErrorStatus = status; }
        public Exception(ErrorStatus status, string message) : base(message) { ErrorStatus = status; }
        public ErrorStatus ErrorStatus { get; }
    }

    /// <summary>Loads the host's native modules (ARX). There are none here: a module the stand-in does not know fails to load.</summary>
    public class DynamicLinker
    {
        /// <summary>
        /// Every call throws in this stub, whatever the file name, whereas AutoCAD loads the named
        /// ARX module into the session.
        /// </summary>
        public void LoadModule(string fileName, bool printit, bool asCmd) =>
            throw new Exception(ErrorStatus.NotApplicable, "Native module " + fileName + " cannot be loaded by the AutoCAD stand-in.");
        /// <summary>
        /// A fixed string in this stub, whereas AutoCAD gives the registry key of the product that
        /// is running.
        /// </summary>
        public string ProductKey => "Software\\Autodesk\\AutoCAD (stand-in)";
    }

    public static class SystemObjects
    {
        public static DynamicLinker DynamicLinker { get; } = new DynamicLinker();
    }

    /// <summary>
    /// Every member has an empty body in this stub, so nothing is shown, whereas AutoCAD shows the
    /// meter on its status bar.
    /// </summary>
    public class ProgressMeter : IDisposable
    {
        public void SetLimit(int max) { }
        public void Start(string displayString) { }
        public void Start() { }
        public void MeterProgress() { }
        public void Stop() { }
        public void Dispose() { }
    }
}
