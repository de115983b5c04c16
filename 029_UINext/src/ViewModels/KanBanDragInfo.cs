/*
 * Makes a drag carry the project's current selection as its source items, set when the drag begins
 * and reset whenever a refresh of selected items is requested.
 */
using Functions;
using GongSolutions.Wpf.DragDrop;
using FenbeRo;
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace UINext.ViewModels
{
    internal class KanBanDragInfo : DragInfo
    {
        public KanBanDragInfo(object sender, object originalSource, MouseButton mouseButton, Func<IInputElement, Point> getPosition, IProject project) :
            base(sender, originalSource, mouseButton, getPosition)
        {
            Project = project;
            // Project must be assigned first, since the selection is read through it.
            this.SourceItems = GetSelectedKanBanNodes();
        }

        private IProject Project { get; }

        private IEnumerable GetSelectedKanBanNodes()
        {
            // The cast throws InvalidCastException unless SelectionViewModels is an
            // ObservableCollection<object>.
            return (ObservableCollection<object>)Project.SelectionViewModels;
        }

        public override void RefreshSelectedItems(object sender)
        {
            this.SourceItems = GetSelectedKanBanNodes();
        }
    }
}
