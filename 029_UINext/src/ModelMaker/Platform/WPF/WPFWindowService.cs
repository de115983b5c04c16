/*
 * Builds WPF windows by kind for the window service: each case turns one WindowKinds value into a
 * view, passing on the caller's arguments, and any other kind throws ArgumentException.
 */
using System;
using System.Diagnostics;
using UINext;
using UINext.Views;

namespace ModelMaker.Platform.WPF {
    public class WPFWindowService : IWindowService {

        internal WPFWindowService() {
        }

        public UINext.IWindow CreateWindow(UINext.WindowKinds windowKind, params object[] args) {
            Trace.WriteLine("making a new window");
            switch (windowKind) {
                case UINext.WindowKinds.MainWindow:
                    Trace.WriteLine("making a new main window");
                    // args[0] must be a boolean, or the cast throws.
                    var mainWindow = new UINext.Views.MainWindow((bool)args[0]);
                    Trace.WriteLine("returning a new main window");
                    return mainWindow;

                case UINext.WindowKinds.ImportComponentWindow:
                    // A first argument that is not a string reaches the window as null.
                    return new ImportComponentWindow(args[0] as string);

                case UINext.WindowKinds.ExternalLinksEditorWindow:
                    return new ExternalLinksEditorWindow();

                default:
                    throw new ArgumentException(string.Format("windowKind '{0}' does not exist.", windowKind));
            }
        }
    }
}
