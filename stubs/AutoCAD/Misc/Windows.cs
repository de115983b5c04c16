// Stand-in for Autodesk.AutoCAD.Windows, Autodesk.AutoCAD.Internal, Autodesk.Windows (the ribbon), the COM interop
// namespaces and Autodesk.AutoCAD.Publishing of the AutoCAD .NET API: the file dialog is the WinForms one,
// the ribbon is a list of tabs kept in memory.
using System;
using System.Collections.ObjectModel;
using System.Windows.Forms;

namespace Autodesk.AutoCAD.Windows
{
    public class OpenFileDialog : IDisposable
    {
        [Flags]
        public enum OpenFileDialogFlags { NoUrls = 1, DefaultIsFolder = 2, ForceDefaultFolder = 4, NoShellExtensions = 8, SearchPath = 16, AllowMultiple = 32, AllowFoldersOnly = 64, AllowAnyExtension = 128 }
        private readonly System.Windows.Forms.OpenFileDialog _dlg = new System.Windows.Forms.OpenFileDialog();
        public OpenFileDialog(string title, string defaultName, string extension, string dialogName, OpenFileDialogFlags flags)
        {
            _dlg.Title = title; _dlg.FileName = defaultName ?? "";
            _dlg.Filter = string.Join("|", Array.ConvertAll((extension ?? "*").Split(';'), e => e + "|*." + e));
        }
        public string Filename => _dlg.FileName;
        public string[] GetFilenames() => _dlg.FileNames;
        public DialogResult ShowDialog() => _dlg.ShowDialog();
        public void Dispose() => _dlg.Dispose();
    }
}

namespace Autodesk.AutoCAD.Windows
{
    /// <summary>AutoCAD's colour dialog: the WinForms one, giving the chosen colour as a true colour.</summary>
    public class ColorDialog : IDisposable
    {
        private readonly System.Windows.Forms.ColorDialog _dlg = new System.Windows.Forms.ColorDialog();
        public Colors.Color Color { get; set; } = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7);
        public bool IncludeByBlockByLayer { get; set; }
        public DialogResult ShowDialog()
        {
            _dlg.Color = Color.ColorValue;
            var r = _dlg.ShowDialog();
            if (r == DialogResult.OK) Color = Colors.Color.FromColor(_dlg.Color);
            return r;
        }
        public void Dispose() => _dlg.Dispose();
    }
}

namespace Autodesk.AutoCAD.Internal
{
    public static class Utils
    {
        public static void SetFocusToDwgView() { }
        public static void PostCommandPrompt() { }
    }

    /// <summary>The AutoCAD colour combo box: a plain combo box that holds the chosen colour.</summary>
    public class TrueColorPicker : ComboBox
    {
        public Colors.Color Color { get; set; } = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7);
        public event EventHandler ColorChanged;
        public event EventHandler SelectionChanged;
        protected override void OnSelectedIndexChanged(EventArgs e) { base.OnSelectedIndexChanged(e); SelectionChanged?.Invoke(this, e); }
        public Colors.Color GetCurrentItemColor() => Color;
        public void SetCurrentByColor(Colors.Color color) { Color = color; ColorChanged?.Invoke(this, EventArgs.Empty); }
    }
}

namespace Autodesk.AutoCAD.Interop
{
    /// <summary>The COM application object: there is no COM here.</summary>
    public interface AcadApplication { }
}

namespace Autodesk.AutoCAD.Interop.Common
{
    public interface AcadEntity { }
}

namespace Autodesk.AutoCAD.Publishing
{
    public class Publisher { }
}

namespace Autodesk.Windows
{
    public class RibbonTab
    {
        public string Id { get; set; } = "";
        public string Title { get; set; } = "";
    }

    public class RibbonControl
    {
        public Collection<RibbonTab> Tabs { get; } = new Collection<RibbonTab>();
    }

    public static class ComponentManager
    {
        public static RibbonControl Ribbon { get; } = new RibbonControl();
    }
}
