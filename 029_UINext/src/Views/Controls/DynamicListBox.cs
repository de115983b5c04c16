/*
 * A ListBox that can defer container preparation. When LoadingEffectActivated is true, each new
 * container that is a FrameworkElement is shrunk to zero maximum size. A background-priority
 * dispatcher callback then restores unlimited size and runs the base preparation. When the flag is
 * false, containers are prepared immediately by the base ListBox.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace UINext.Views.Controls;

public class DynamicListBox : ListBox
{
    private List<Tuple<DependencyObject, object>> ItemsToLoadList {
        get {
            return [];
        }
    }

    public static readonly DependencyProperty LoadingEffectActivatedProperty =
        DependencyProperty.Register("LoadingEffectActivated", typeof(bool), typeof(DynamicListBox), new PropertyMetadata(false));

    public bool LoadingEffectActivated {
        get { return (bool)GetValue(LoadingEffectActivatedProperty); }
        set { SetValue(LoadingEffectActivatedProperty, value); }
    }

    protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
    {
        if (LoadingEffectActivated)
        {
            if (element is FrameworkElement frameworkElement)
            {
                frameworkElement.MaxHeight = 0;
				frameworkElement.MaxWidth = 0;

				Tuple<DependencyObject, object> dataTuple = new Tuple<DependencyObject, object>(element, item);
                ItemsToLoadList.Add(dataTuple);
                PrepareContainerForItemOnDispatcher(dataTuple);
            }
        } else
        {
            base.PrepareContainerForItemOverride(element, item);
        }
    }

    private void PrepareContainerForItemOnDispatcher(Tuple<DependencyObject, object> dataTuple)
    {
        // CurrentDispatcher belongs to the thread preparing the container. Background priority
        // lets pending higher-priority work such as layout and rendering run before each item
        // appears.
        Dispatcher.CurrentDispatcher.BeginInvoke(() => {
            FrameworkElement frameworkElement  = (FrameworkElement)dataTuple.Item1;
            frameworkElement.MaxHeight = Double.PositiveInfinity;
            frameworkElement.MaxWidth = Double.PositiveInfinity;
            ItemsToLoadList.Remove(dataTuple);
            base.PrepareContainerForItemOverride(dataTuple.Item1, dataTuple.Item2);
        }, DispatcherPriority.Background);
    }
}
