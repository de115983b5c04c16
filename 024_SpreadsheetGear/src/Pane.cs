/*
 * Shows a one-line text message in place of a sheet, for when the workbook's first worksheet is
 * missing or is a macro, Visual Basic module or dialog sheet. The pane reports no worksheet window
 * info, shows no scroll bars and lays none out. Painting builds a text painter on first use and
 * reuses it until a scale change or Dispose clears it. Every invalidation is passed to the host
 * and then triggers a paint, layout and accessibility refresh.
 */
using System.Threading;
using System.Threading.Tasks;

internal abstract class Pane : GenericWorkbookFirstWorksheetRequiredPane
{
  /// <summary>
  /// Built lazily in PaintAsync; setting it to null forces a rebuild on the next foreground paint.
  /// </summary>
  TextPainter? _textPainter;
  Pen? _pen;
  TextPaneContent _textPane;
  ExtendedSetting _settings;

  internal abstract TextPaneContent CreateTextPaneContent();
  internal abstract ExtendedSetting CreateExtendedSetting();

  internal Pane(Window window)
    : base(window)
  {
    _textPane = CreateTextPaneContent();
    _settings = CreateExtendedSetting();
  }

  internal override SpreadsheetGear.IWorksheetWindowInfo? WWI
  {
    get { return null; }
  }

  internal override bool ScrollBarsVisible { get { return false; } }

  internal override void InvalidateState(RenderArgs args)
  {
    RefreshView();
  }

  internal override void Dispose()
  {
    base.Dispose();
    _textPainter = null;
  }

  internal override Task<TextPaneContent> GetAccessibleTextAsync(CancellationToken cancel)
  {
    return CompletedTask.FromResult(_textPane);
  }

  internal override async Task<ExtendedSetting?> GetExtendedSettingAsync(CancellationToken cancel, SettingScope scope)
  {
    // The setting is returned only when it applies to the requested scope; otherwise the caller
    // gets null.
    if (await CompletedTask.WithCancellation(cancel, _settings.AppliesToAsync(cancel, scope)))
    {
      return _settings;
    }
    return null;
  }

  internal override void ChangeScale(Scale scale, ScaleChange change)
  {
    base.ChangeScale(scale, change);
    // Clearing the painter makes the next paint rebuild it for the new scale.
    _textPainter = null;
  }

  internal override void Invalidate(Invalidation invalidation)
  {
    Host().Invalidate(invalidation);
    RefreshView();
  }

  internal override void InvalidateAll()
  {
    Invalidate(Invalidation.All);
  }

  internal override Task UpdateAsync(CancellationToken cancel)
  {
    return VisibleRowCount().UpdateAsync(cancel);
  }

  internal override void LayoutScrollBars()
  {
  }

  internal override Task PaintAsync(CancellationToken cancel, RenderArgs args, bool printing)
  {
    if (args.Phase() == RenderPhase.Foreground)
    {
      DrawingContext context = args.Context();
      // Gray text when there is no sheet at all; normal window text when a sheet exists but its
      // type is unsupported.
      Brush brush = WorkbookFirstWorksheetRequired == null ? context.GetBrush(SystemBrush.GrayText) : context.GetBrush(SystemBrush.WindowText);
      if (_textPainter == null)
      {
        // Resetting happens only while creating the painter, not on every paint.
        context.Reset();
        _textPainter = new TextPainter.DefaultTextPainter();
        _textPainter.SetFont("Tahoma", 10d, FontStyles.Normal, SpreadsheetGear.SystemColors.WindowText);
        _pen = new Pen();
      }
      ((ITextContent)_textPainter).SetText(Message);
      // Layout repeats on each paint so the text tracks the current bounds, DPI and zoom.
      _textPainter.Layout(ClientBounds(), DpiScale(), Zoom(), ViewState());
      _textPainter.Layout(context, _pen);
      _textPainter.Draw(context, _pen, brush, null);
    }
    return CompletedTask.Completed;
  }

  string Message
  {
    get
    {
      var sheet = WorkbookFirstWorksheetRequired;
      if (sheet != null)
      {
        switch (sheet.Type)
        {
          case SpreadsheetGear.SheetType.Excel4MacroSheet:
            return "Macro Sheet Not Supported";
          case SpreadsheetGear.SheetType.VisualBasicModule:
            return "Visual Basic Module Sheet Not Supported";
          case SpreadsheetGear.SheetType.Dialog:
            return "Dialog Sheet Not Supported";
        }
      }
      // Reached both for a null sheet and for any sheet type other than the three above.
      return "Invalid Workbook or Display Reference";
    }
  }

  void RefreshView()
  {
    Host().Refresh(Invalidation.Paint | Invalidation.Layout | Invalidation.Accessibility);
  }
}
