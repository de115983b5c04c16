/*
 * Expander subclass that adds two bindable properties: a folder visibility defaulting to Visible
 * and an expand command defaulting to null. The class only stores these values, so any effect they
 * have comes from whatever binds to them.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;

namespace UINext.Views
{
    public class ExpanderEx : Expander
    {
        #region Dependency Properties

        public static readonly DependencyProperty FolderVisibilityProperty =
            DependencyProperty.Register("FolderVisibility", typeof(Visibility), typeof(ExpanderEx), new PropertyMetadata(Visibility.Visible));

        /// <summary>
        /// Defaults to null, so anything using it must allow for no command being set.
        /// </summary>
        public static readonly DependencyProperty ExpandCommandProperty =
            DependencyProperty.Register("ExpandCommand", typeof(ICommand), typeof(ExpanderEx), new PropertyMetadata(null));
        #endregion

        #region Public and private properties

        public Visibility FolderVisibility
        {
            get { return (Visibility)GetValue(FolderVisibilityProperty); }
            set { SetValue(FolderVisibilityProperty, value); }
        }

        public ICommand ExpandCommand
        {
            get { return (ICommand)GetValue(ExpandCommandProperty); }
            set { SetValue(ExpandCommandProperty, value); }
        }

        #endregion
    }
}
