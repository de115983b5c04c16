using System.Collections.Generic;
using System.Windows;
using FenbeRo;

namespace UINext.Views;

/// <summary>
///     Interaction logic for CommentForm.xaml
/// </summary>
public partial class CommentForm
{
  private readonly bool replaceOnType;

  public CommentForm(List<INode> nodes)
  {
    InitializeComponent();
    CommentTextBox.Text = commentToDisplay(nodes);
    replaceOnType = nodes != null && nodes.Count > 1;
  }

  /// <summary>
  /// A single node shows its own comment. For several nodes, no text is shown; at most a warning
  /// that saving will overwrite their comments.
  /// </summary>
  private static string commentToDisplay(List<INode> pCells)
  {
    if (pCells == null)
      return "";

    if (pCells.Count == 1)
    {
      if (pCells[0] is IGroupNode gn)
        return gn.Comment;
      if (pCells[0] is IEquationNode en)
        return en.Comment;
      return "";
    }
    // More than one cell selected

    var hasSomeComment = false;
    foreach (var cell in pCells)
    {
      if (cell is IGroupNode gn1 && gn1.HasComment)
        hasSomeComment = true;
      else if (cell is IEquationNode en1 && en1.HasComment)
        hasSomeComment = true;
    }

    if (hasSomeComment)
      return
        "<Some of the selected cells have existing comments. If you type a new comment here, it will replace all existing ones>";
    return "";
  }

  public string CommentText => CommentTextBox.Text;

  private void Button_Click(object sender, RoutedEventArgs e)
  {
    DialogResult = true;
    Hide();
  }

  private void Button_Click_1(object sender, RoutedEventArgs e)
  {
    DialogResult = false;
    Hide();
  }

  private void CommentTextBox_Loaded(object sender, RoutedEventArgs e)
  {
    CommentTextBox.Focus();
    // For a single node the caret goes to the end so typing adds to an existing comment instead of replacing it.
    // For several nodes any shown warning is selected so typing replaces it.
    if (replaceOnType)
      CommentTextBox.SelectAll();
    else
      CommentTextBox.SelectionStart = CommentTextBox.Text.Length;
  }
}
