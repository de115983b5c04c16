using System;
using ModelMaker;
using UINext.ViewModels;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for UndoHistoryWindow.xaml: the undo and redo lists of the undo manager,
    /// with Undo, Redo and Clear. One window at a time (Instance), which forgets itself on close.
    /// </summary>
    public partial class UndoHistoryWindow : IWindow, IView
    {
        public UndoHistoryWindow()
        {
            InitializeComponent();
        }

        public static UndoHistoryWindow Instance { get; set; }

        /// <summary>
        /// Shows the current UndoManager.Instance, which is replaced when another model is opened.
        /// </summary>
        public void AcquireUndoManager()
        {
            DataContext = new UndoHistoryViewModel(UndoManager.Instance);
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            if (Instance == this)
            {
                Instance = null;
            }
        }
    }
}
