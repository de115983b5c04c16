// Namespaces that `using` lines of 010 (and 029) files name, whose classes now live elsewhere:
// the undo classes are in 011 (namespace ModelMaker), the windows in UINext, the helpers in
// ModelMaker. Declared (empty) so those using lines keep compiling.
namespace ModelMaker.Undo { }
namespace ModelMaker.Utilities { }
namespace ModelMaker.ErrorsEtc { }
namespace ModelMaker.UI { }
namespace ModelMaker.UI_Interfaces.UserMessages { }
namespace ModelMaker.MsgBox_NS { }
namespace ModelMaker.Views { }
namespace ModelMaker.Optimization { }
namespace ModelMaker.Infix_communication { }
namespace ModelMaker.History { }
namespace ModelMaker.ExternalLink_Subclassing { }
namespace ModelMaker.Code.GUI.InputDictionary { }
namespace ModelMaker.BrateLix.Core.CoreLogic { }
namespace UIGlobalsBase { }
namespace UndoableStateMemento { }
namespace MBox { }
namespace OpenBoxScripting { }
namespace OfficeTools { }
namespace ExcelTools { }
namespace ExcelMakerOb { }
namespace ExcelLinkerOB { }
namespace ExcelInterfaces { }
namespace ExcelApi { }
namespace DocumenterOB { }
namespace DataSets { }
namespace DataIngestion { }
namespace ExternLinks { }
namespace ImportExport { }
