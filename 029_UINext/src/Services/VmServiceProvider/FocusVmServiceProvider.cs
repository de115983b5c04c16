/*
 * Declares the navigation and layout calls for the focus view model, plus an enum that tells
 * Context_SwitchedTo whether to attach or detach a handler.
 */
using System;
using System.Windows;

namespace UINext.Services.VmServiceProvider
{
    public enum EventAction
    {
        Subscribe = 0,
        Unsubscribe = 1
    }

    public interface IFocusVmServiceProvider
    {
        /// <summary>
        /// The action argument picks subscribe or unsubscribe, so one method serves both
        /// directions.
        /// </summary>
        void Context_SwitchedTo(EventHandler handler, EventAction action);
        void OnLeftKeyPressed();
        void OnDownKeyPressed();
        void OnRightKeyPressed();
        void OnUpKeyPressed();
        void FocusOnSelectedNode();

        /// <summary>
        /// Calls Measure, Arrange and UpdateLayout on a given UIElement.
        /// </summary>
        void Arrange(UIElement element);
    }
}
