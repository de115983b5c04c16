/*
 * Runs a drag that sets a width, plus a double-click action. The base class tracks the press, move
 * and release. This subclass computes the preview bounds from the start position and turns the
 * finished gesture into a width command on the target range. It passes true for the base's column
 * flag, so sheet protection is checked against AllowFormattingColumns. The nested AutoFitOperation
 * lets only certain operation kinds reach the base press and release handlers.
 */
using System;
using System.Threading.Tasks;

internal abstract class 斻 : 撴
{
  internal 斻(棐 A_0, 繣 A_1)
    : base(A_0, A_1, true)
  {
  }

  internal override 낖 砕(鼟 A_0) => this.蹃() ? 낖.鶬 : 낖.鞂;

  internal override void 趨()
  {
    // The max keeps the dragged position from going below startPosition minus Anchor.訧(). For
    // example, start 100, offset -30 and 訧() 20 give max(70, 80) = 80.
    int num = Math.Max(this.贼() + ((坙) this).鍦(), this.贼() - this.Anchor.訧());
    int A_0 = ((琝) ((憟) this).谵()).謮(num);
    this.PrimaryBounds = new 扞(A_0, ((琝) ((憟) this).谵()).ꟲ());
    this.SecondaryBounds = new 扞(A_0, ((琝) ((憟) this).谵()).ꓝ());
  }

  internal override Task<bool> 躯(虷 A_0, bool A_1)
  {
    // A_1 is true on the double-click path from 稣, which sends width 0.0 with the true flag for
    // the target's entire column.
    if (A_1)
    {
      铙.鶬 command = new 铙.鶬(this.TargetRange().EntireColumn, 0.0, true);
      command.ReselectOnUndoRedo = this.TargetRange().IsEntireColumns;
      return this.訧(A_0, (SpreadsheetGear.Commands.Command) command, true);
    }
    // A zero displacement means the drag ended where it began, so no command is built and the task
    // yields false.
    int num = this.PrimaryBounds.谵() - this.贼();
    if (num != 0)
    {
      勵 measurer = ((憟) this).謮();
      // The finally calls 訧() on the base even if measuring or building the command throws.
      try
      {
        int col = this.Anchor.訧() + num;
        double width = measurer.訧(col);
        铙.鶬 command = new 铙.鶬(this.TargetRange(), width, false);
        command.ReselectOnUndoRedo = this.TargetRange().IsEntireColumns;
        return this.訧(A_0, (SpreadsheetGear.Commands.Command) command, true);
      }
      finally
      {
        ((憟) this).訧();
      }
    }
    else
      return 蝾.訧(false);
  }

  internal override Task<옅> 辶(虷 A_0, 鼟 A_1) => CellSearchHelpers.謮(this.骗(), A_0, ((憟) this).贼(), A_1.贼(), A_1.谵(), this);

  /// <summary>
  /// 镴() is used only when it spans entire columns and 鮞().谵 accepts the anchor's column index.
  /// Otherwise the target is the single cell in row 0 at column Anchor.謮().
  /// </summary>
  [System.Runtime.CompilerServices.SpecialName]
  private SpreadsheetGear.IRange TargetRange() => !this.镴().IsEntireColumns || !this.鮞().谵(this.Anchor.謮()) ? ((憟) this).轊().Cells[0, this.Anchor.謮()] : this.镴();

  internal abstract class AutoFitOperation : 斻
  {
    internal AutoFitOperation(棐 A_0, 繣 A_1)
      : base(A_0, A_1)
    {
    }

    internal override 낖 砕(鼟 A_0) => 낖.谵;

    internal override Task<옅> 辶(虷 A_0, 鼟 A_1) => ((坙) this).酘().訧(A_0, A_1.贼(), A_1.谵(), false, this);

    internal override Task<坙> 稣(虷 A_0, 鼟 A_1)
    {
      // Only MouseDown and TouchDown reach the base press handling. Any other kind completes with
      // a null result, so no resize starts.
      switch (A_1.轊())
      {
        case 虷.OperationKind.MouseDown:
        case 虷.OperationKind.TouchDown:
          return base.稣(A_0, A_1);
        default:
          return 坙.CompletedNullTask;
      }
    }

    internal override Task<坙> 笪(虷 A_0, 鼟 A_1)
    {
      switch (A_1.轊())
      {
        case 虷.OperationKind.ꇈ:
        case 虷.OperationKind.ꛫ:
          return base.笪(A_0, A_1);
        default:
          return 坙.CompletedNullTask;
      }
    }
  }
}
