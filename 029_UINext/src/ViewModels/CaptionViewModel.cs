using System.Dynamic;
using System.Windows;
using System.Windows.Media;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;

namespace UINext.ViewModels;

/// <summary>
/// A view model for rendering captions in Focus mode. This is NOT an EquationNodeViewModel.Captions are not semantic elements in the Model, so this special
/// ViewModel exists to take that display-y information into account.
/// </summary>
public class CaptionViewModel : BoundingViewModel
{
    #region Bindings

    /// <summary>
    /// Empty rather than null so a caption that is never given text still binds to a string.
    /// </summary>
    private string text = "";

    public string Text
    {
        get => text;
        set => Set(nameof(Text), ref text, value);
    }

    /// <summary>
    /// Left null until set; AddGroupCaptions and AddHeading always assign one of the shared static
    /// brushes.
    /// </summary>
    private SolidColorBrush foreground = null;

    public SolidColorBrush Foreground
    {
        get => foreground;
        set => Set(nameof(Foreground), ref foreground, value);
    }

    /// <summary>
    /// Group captions keep this size of 12; headings raise it to 15.
    /// </summary>
    private double fontSize = 12;

    public double FontSize
    {
        get => fontSize;
        set => Set(nameof(FontSize), ref fontSize, value);
    }

    private FontWeight fontWeight;

    public FontWeight FontWeight
    {
        get => fontWeight;
        set => Set(nameof(FontWeight), ref fontWeight, value);
    }

    /// <summary>
    /// ArrangeColumn sets this to Visible or Hidden for column headings only; group captions keep
    /// the default.
    /// </summary>
    private Visibility visibility;

    public Visibility Visibility
    {
        get => visibility;
        set => Set(nameof(Visibility), ref visibility, value);
    }

    #endregion
}
