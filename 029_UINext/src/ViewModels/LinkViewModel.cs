/*
 * Describes one line between two bounding view models: Start and End are the connected items, and
 * X1, Y1, X2 and Y2 are its end coordinates, each raising a change notification when set to a new
 * value.
 */
using System.Dynamic;
using System.Windows;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;

namespace UINext.ViewModels;

/// <summary>
/// A view model for displaying links.
/// </summary>
public class LinkViewModel : BoundingViewModel
{
    #region Bindings

    private BoundingViewModel start;

    public BoundingViewModel Start
    {
        get => start;
        set => Set(nameof(Start), ref start, value);
    }

    private BoundingViewModel end;

    public BoundingViewModel End
    {
        get => end;
        set => Set(nameof(End), ref end, value);
    }

    /// <summary>
    /// The coordinates are stored as given; nothing here derives them from Start or End.
    /// </summary>
    private double x1;

    public double X1
    {
        get => x1;
        set => Set(nameof(X1), ref x1, value);
    }

    private double x2;

    public double X2
    {
        get => x2;
        set => Set(nameof(X2), ref x2, value);
    }

    private double y1;

    public double Y1
    {
        get => y1;
        set => Set(nameof(Y1), ref y1, value);
    }

    private double y2;

    public double Y2
    {
        get => y2;
        set => Set(nameof(Y2), ref y2, value);
    }

    #endregion
}
