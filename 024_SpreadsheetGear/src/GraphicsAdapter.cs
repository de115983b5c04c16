/*
 * Converts sizes between twips, points, zoomed screen pixels, characters and width units worth
 * 1/256 of a digit's width, and declares the measuring and drawing operations that concrete
 * graphics back ends supply. Initialize, reached through a subclass's Synchronize, stores dpi and
 * zoom, measures digit samples through the abstract MeasureString to find one digit's width and
 * its padding, and derives the ratios the conversion methods read, so those methods give
 * meaningless results until it has run. Matches compares the stored zoom, sample mode and font
 * values so a synchronized adapter can be reused. NoGraphicsMeasurer returns fixed measurements
 * during its own initialization and throws for most other graphics calls.
 */
using SpreadsheetGear;
using System;

internal abstract class GraphicsAdapter
{
	internal readonly bool IsFallback;

	private NameBuilderContext measurer;
	private 彉 standardRenderTarget;

	private 捥[] cachedEntries;

	protected 陻 Renderer;

	private System.Text.StringBuilder stringBuilder;

	private int textHeightPixels;
	/// <summary>
	/// digitWidth is one digit's width in pixels (two digits when doubleSample is set), and
	/// digitPadding is the extra width a lone digit measures beyond it; Initialize sets both.
	/// </summary>
	private double digitPadding;
	private double digitWidth;
	private int sampleWidthUnits;
	private bool isArabic;
	private int readingLayout;
	private int fontSize;
	private bool fontBold;
	private string fontName;
	private bool fontItalic;

	private bool doubleSample;
	private double pixelsPerWidthUnit;
	private double pointsPerWidthUnit;
	private double zoomPixelFactorY;
	private double zoomFactor;
	private double widthUnitsPerPixel;
	private double widthUnitsPerPoint;
	private double inverseZoomFactor;
	private double pointsPerPixelX;
	private double pixelsPerPointX;
	private double pointsPerPixelY;
	private double pixelsPerPointY;
	private double pixelsPerTwipY;
	private double dpiXScale;
	private double devicePixelsPerTwipX;
	private double devicePixelsPerTwipY;
	private double zoomRatio;
	private double charactersPerPixel;
	private double pixelsPerCharacter;
	private double dpiX;
	private double dpiY;
	private int zoom;

	private const string EightDigits = "00000000";
	private const string SevenDigits = "0000000";
	private const string OneDigit = "0";

	/// <summary>
	/// Static, so every adapter instance shares it; GetSharedState fills it lazily, and
	/// ResetSharedState or SetSharedState replace it.
	/// </summary>
	private static 够 sharedState;

	internal abstract 彉 CreateRenderTarget();
	internal abstract int MeasureTextHeight(䚡 alignment, 鯂 workbookState);
	internal abstract 堘 CreatePictureImage(SpreadsheetGear.Shapes.IPictureFormat pictureFormat);
	internal abstract 堘 CreateGraphicImage(SpreadsheetGear.Printing.IGraphic graphic);
	internal abstract GraphicsSurface CreateSurface();
	internal abstract GraphicsSurface CreateAutoShapeSurface(SpreadsheetGear.Shapes.AutoShapeType shapeType);
	internal abstract GraphicsSurface CreateAutoShapeSurface(SpreadsheetGear.Shapes.AutoShapeType shapeType, bool variant);
	internal abstract GraphicsSurface CreateShapeSurface(SpreadsheetGear.Shapes.ShapeType shapeType);
	internal abstract void ApplyPageSetup(SpreadsheetGear.IPageSetup pageSetup);
	internal abstract void Synchronize(NameBuilderContext measurer, 鯂 workbookState, bool doubleSample, int zoom);
	internal abstract void PrepareChart(SpreadsheetGear.Charts.IChart chart);
	internal abstract void MeasureString(䚡 alignment, string text, 鯂 workbookState, out double width, out double height);
	internal abstract void MeasureStringInWidth(䚡 alignment, string text, 鯂 workbookState, double availableWidth, out double width, out double height);
	internal abstract void MeasureFragments(䚡 alignment, ᲂ.afn[] fragments, ref ᲂ text, 鯂 workbookState, int rotation, double availableWidth, out double width, out double height);
	internal abstract void Render(큋 target);
	internal abstract void MeasureVerticalString(䚡 alignment, string text, 鯂 workbookState, out double width, out double height);
	internal abstract bool HasGraphics();
	internal abstract void DrawSurfacePath(GraphicsSurface surface, 智 path, double opacity, bool fill, bool stroke);

	/// <summary>
	/// A single key refilled in place by GetPicture and GetMathString, so a reference obtained from
	/// GetPictureKey sees each later refill.
	/// </summary>
	private ajm pictureKey = new ajm();

	protected GraphicsAdapter(bool isFallback)
	{
		this.IsFallback = isFallback;
	}

	internal bool IsDoubleSample()
	{
		return this.doubleSample;
	}

	internal int GetTextHeightPixels()
	{
		return this.textHeightPixels;
	}

	internal int GetSampleWidthUnits()
	{
		return this.sampleWidthUnits;
	}

	internal double GetDpiX()
	{
		return this.dpiX;
	}

	internal double GetDpiY()
	{
		return this.dpiY;
	}

	internal ajm GetPictureKey()
	{
		return this.pictureKey;
	}

	/// <summary>
	/// With doubleSample set the sample doubles to sixteen zeros, so the digit width Initialize
	/// derives then spans two digits.
	/// </summary>
	internal string GetEightDigitSample()
	{
		string text = "00000000";
		if (this.doubleSample)
		{
			text += "00000000";
		}
		return text;
	}

	internal string GetSevenDigitSample()
	{
		string text = "0000000";
		if (this.doubleSample)
		{
			text += "0000000";
		}
		return text;
	}

	internal string GetOneDigitSample()
	{
		string text = "0";
		if (this.doubleSample)
		{
			text += "0";
		}
		return text;
	}

	internal double GetZoomFactor()
	{
		return this.zoomFactor;
	}

	internal double GetZoomRatio()
	{
		return this.zoomRatio;
	}

	internal NameBuilderContext GetMeasurer()
	{
		return this.measurer;
	}

	internal int GetZoom()
	{
		return this.zoom;
	}

	/// <summary>
	/// Recomputes the zoom-dependent ratios only when the zoom actually changes. At 96 dpi and zoom
	/// 100: zoomRatio 1, pointsPerPixelY 7200 / 9600 = 0.75, pixelsPerTwipY 9600 / 144000 = 1/15,
	/// zoomFactor 0.05.
	/// </summary>
	internal void SetZoom(int zoom)
	{
		if (this.zoom != zoom)
		{
			this.zoom = zoom;
			this.zoomRatio = 100.0 / (double)this.zoom;
			this.pointsPerPixelY = 7200.0 / (double)(this.dpiY * (double)this.zoom);
			this.pixelsPerPointY = 1.0 / (double)this.pointsPerPixelY;
			this.pixelsPerTwipY = (double)this.dpiY * (double)this.zoom / 144000.0;
			this.zoomFactor = (double)this.zoom / 2000.0;
			this.zoomPixelFactorY = this.zoomFactor * (double)this.dpiY / 72.0;
			this.inverseZoomFactor = 2000.0 / (double)this.zoom;
			this.pointsPerPixelX = 7200.0 / (double)(this.dpiX * (double)this.zoom);
			this.pixelsPerPointX = 1.0 / (double)this.pointsPerPixelX;
		}
	}

	/// <summary>
	/// Must run before any conversion method is used; NoGraphicsMeasurer's Synchronize calls it
	/// with 96 dpi.
	/// </summary>
	internal virtual void Initialize(NameBuilderContext measurer, 鯂 workbookState, bool doubleSample, int zoom, double dpiX, double dpiY)
	{
		this.measurer = measurer;
		this.doubleSample = doubleSample;
		this.dpiX = dpiX;
		this.dpiY = dpiY;
		// Resetting zoom to 0 forces SetZoom to recompute, because the dpi values just changed
		// even when the zoom did not.
		this.zoom = 0;
		this.dpiXScale = dpiX / 96.0;
		this.devicePixelsPerTwipX = dpiX / 1440.0;
		this.devicePixelsPerTwipY = dpiY / 1440.0;
		this.SetZoom(zoom);
		double sampleWidth = 0.0;
		// With no state supplied, a new 鯂 built from measurer supplies the font values and the
		// measuring context.
		if (workbookState == null)
		{
			workbookState = new 鯂(measurer);
		}
		// These six values are the ones Matches later compares to decide whether this adapter
		// still fits a workbook state.
		this.isArabic = workbookState.며();
		this.readingLayout = workbookState.륩();
		this.fontSize = workbookState.띛();
		this.fontBold = workbookState.뙔();
		this.fontName = workbookState.땍();
		this.fontItalic = workbookState.뀪();
		double width;
		double height;
		// The eight-digit width minus the seven-digit width cancels any fixed padding and leaves
		// one digit; a lone digit's width minus that is the padding. Example: 64, 56 and 13 pixels
		// give digitWidth 8 and digitPadding 5.
		this.MeasureString(䚡.ꇈ, this.GetEightDigitSample(), workbookState, out width, out height);
		sampleWidth = width;
		this.MeasureString(䚡.ꇈ, this.GetSevenDigitSample(), workbookState, out width, out height);
		this.digitWidth = sampleWidth - width;
		this.MeasureString(䚡.ꇈ, this.GetOneDigitSample(), workbookState, out width, out height);
		this.digitPadding = width - this.digitWidth;
		// MeasureTextHeight reports twips; at 96 dpi and zoom 100, 289 twips become 289 / 15 ≈ 19
		// pixels.
		this.textHeightPixels = this.TwipsToPixelsY(this.MeasureTextHeight(䚡.蹃, workbookState));
		// 0.00390625 is 1/256, so digitWidth 8 gives 0.03125 pixels per width unit and 32 width
		// units per pixel.
		this.pixelsPerWidthUnit = 0.00390625 * this.digitWidth;
		this.widthUnitsPerPixel = 256.0 / this.digitWidth;
		this.charactersPerPixel = 1.0 / this.digitWidth;
		this.pixelsPerCharacter = this.digitWidth;
		this.pointsPerWidthUnit = this.pixelsPerWidthUnit * 72.0 / dpiX;
		this.widthUnitsPerPoint = this.widthUnitsPerPixel * dpiX / 72.0;
		// Sample width plus 1.5 points: 64 pixels at 96 dpi and zoom 100 gives 64 + 2 = 66 pixels,
		// or 2112 width units.
		this.sampleWidthUnits = this.PixelsToWidthUnits(sampleWidth + this.pixelsPerPointX * 1.5);
	}

	/// <summary>
	/// Synchronizes from the workbook's own measurer and state, then passes this adapter to
	/// workbook.訧.
	/// </summary>
	internal void SynchronizeWith(澕 workbook, bool doubleSample, int zoom)
	{
		this.Synchronize(workbook.퐟(), workbook.dpx.송(), doubleSample, zoom);
		workbook.訧(this);
	}

	/// <summary>
	/// Calls 祀 on the cached target and drops it, so the next GetStandardRenderTarget builds a
	/// fresh one through CreateRenderTarget.
	/// </summary>
	internal virtual void ReleaseRenderTarget()
	{
		if (this.standardRenderTarget != null)
		{
			this.standardRenderTarget.祀();
			this.standardRenderTarget = null;
		}
	}

	/// <summary>
	/// True only if sample mode, zoom and all six font values read in Initialize equal those of
	/// workbookState; dpi is not compared.
	/// </summary>
	internal bool Matches(bool doubleSample, int zoom, 鯂 workbookState)
	{
		return this.doubleSample == doubleSample &&
			   this.zoom == zoom &&
			   this.fontSize == workbookState.띛() &&
			   this.fontName.Equals(workbookState.땍()) &&
			   this.isArabic == workbookState.며() &&
			   this.readingLayout == workbookState.륩() &&
			   this.fontBold == workbookState.뙔() &&
			   this.fontItalic == workbookState.뀪();
	}

	/// <summary>
	/// Bounds are rotated only for a nonzero angle from -90 to 90 with positive width and height;
	/// any other input leaves both sizes unchanged.
	/// </summary>
	internal void AdjustForRotation(double angle, ref double width, ref double height)
	{
		if (angle != 0.0 && angle >= -90.0 && angle <= 90.0 && width > 0.0 && height > 0.0)
		{
			this.RotateBounds(angle, ref width, ref height);
		}
	}

	/// <summary>
	/// Renderer is never assigned in this class, so a derived type must set it before this runs;
	/// the angle is passed before the sizes.
	/// </summary>
	internal void RotateBounds(double angle, ref double width, ref double height)
	{
		this.Renderer.訧(angle);
		this.Renderer.訧(ref width, ref height);
	}

	/// <summary>
	/// Reuses the state attached to workbookState only if it was built for the current zoom factor
	/// and dpiY, is a 흼, and its picture's 谵 value equals pictureKey.轊; otherwise any stale state
	/// gets its 榏 call, and a new 흼 for this adapter is attached and used.
	/// </summary>
	internal 홵 GetCachedPicture(鯂 workbookState)
	{
		䳋 state = workbookState.롢();
		if (state != null)
		{
			if (state.訧 == this.GetZoomFactor() && (state.謮 == this.GetDpiY()))
			{
				흼 entry = state as 흼;
				if (entry != null)
				{
					홵 picture = entry.訧();
					if (picture.谵() == this.GetPictureKey().轊)
					{
						return picture;
					}
				}
			}
			state.榏();
		}
		흼 created = new 흼(this, workbookState);
		workbookState.訧((䳋)created);
		return created.訧();
	}

	internal 홵 GetPicture(仙 source)
	{
		return this.GetPicture(source.鉟(), source.轊(), source.酘());
	}

	/// <summary>
	/// scale multiplies the caller's pixels per point by this adapter's zoomed pixels per point; at
	/// zoom 100 and 96 dpi, pixelsPerPoint 1 gives about 1.333.
	/// </summary>
	internal 홵 GetPicture(string formula, 㥆 expression, double pixelsPerPoint)
	{
		double scale = pixelsPerPoint * this.pixelsPerPointY;
		this.GetPictureKey().訧(this.GetMeasurer().ꃁ(), formula, expression, scale, pixelsPerPoint);
		return this.CreatePicture(this.GetPictureKey());
	}

	/// <summary>
	/// The base returns null; an adapter that can draw pictures overrides this and
	/// CreateMathString.
	/// </summary>
	internal virtual 홵 CreatePicture(ajm key)
	{
		return null;
	}

	/// <summary>
	/// Fills the shared key with a fixed scale of 1, unlike GetPicture.
	/// </summary>
	internal 푧 GetMathString(string formula, 㥆 expression)
	{
		this.GetPictureKey().訧(this.GetMeasurer().ꃁ(), formula, expression, 1.0, 1.0);
		return this.CreateMathString(this.GetPictureKey());
	}

	internal virtual 푧 CreateMathString(ajm key)
	{
		return null;
	}

	/// <summary>
	/// Calls MeasureCellText between the ꃁ and foz calls on the cell's context.fla, passing the
	/// parameters object obtained in between.
	/// </summary>
	internal void MeasureCell(糰 cell, ref 糰.CellCursor cursor, SharedFormula style, 鳉 formatter, int availableWidth, out double width, out double height, bool includeFormat)
	{
		隟.ParseContext context = cell.鍦().鮞();
		context.fla.ꃁ();
		炜.䑯 parameters = context.fla.ᡂ();
		this.MeasureCellText(cell, ref cursor, style, formatter, parameters, availableWidth, out width, out height, includeFormat);
		context.fla.foz();
	}

	internal virtual void MeasureCellText(糰 cell, ref 糰.CellCursor cursor, SharedFormula style, 鳉 formatter, 炜.䑯 parameters, int availableWidth, out double width, out double height, bool includeFormat)
	{
		鯂 workbookState = style.뀪();
		澕 workbook = cell.fbw;
		溎 resources = workbook.픦();
		NameBuilderContext textMeasurer = resources.dia;
		// Clears the text buffer before the cell fills it, because textMeasurer comes from the
		// workbook resources and is reused for every cell.
		textMeasurer.ghh.镴.镴(0);
		ᲂ.afn[] fragments = null;
		int rotation = style.GetTextRotation();
		cell.fbq.cfm[cursor.fcc].訧(cell, cursor.fca, parameters, includeFormat);
		鳉.adx flags;
		// Formatting runs only when parameters.ꃁ() is false; otherwise the buffer is measured as
		// the cell left it.
		if (!parameters.ꃁ())
		{
			flags = 0;
			if (resources.Date1904)
			{
				flags |= 鳉.adx.訧;
			}
			// A rotation of byte.MaxValue (255) selects one flag here and the vertical-text
			// measuring path below.
			if (rotation != (int)byte.MaxValue)
			{
				flags |= 鳉.adx.謮;
			}
			else
			{
				flags |= 鳉.adx.谵;
			}
			formatter.訧(resources, parameters, ref textMeasurer.ghh, flags, 11, workbook.혭().DisplayZeros);
			// Fragment runs are kept only if the buffer's check against parameters.epl succeeds;
			// otherwise the plain formatted string is measured instead.
			if (parameters.馐())
			{
				fragments = cell.fbq.cfm[cursor.fcc].鉟(cell, cursor.fca);
				if (fragments != null && !textMeasurer.ghh.镴.訧(ref parameters.epl))
				{
					fragments = null;
				}
			}
		}
		if (fragments != null && fragments.Length != 0)
		{
			this.MeasureFragments(䚡.ꇈ, fragments, ref textMeasurer.ghh.镴, workbookState, rotation, availableWidth, out width, out height);
		}
		else
		{
			string text = textMeasurer.ghh.镴.ToString();
			if (rotation == (int)byte.MaxValue)
			{
				this.MeasureVerticalString(䚡.ꇈ, text, workbookState, out width, out height);
			}
			else
			{
				this.MeasureStringInWidth(䚡.ꇈ, text, workbookState, availableWidth, out width, out height);
				// Only this non-vertical path goes through AdjustForRotation's range check.
				this.AdjustForRotation((double)rotation, ref width, ref height);
			}
		}
	}

	/// <summary>
	/// fragments must hold at least one element, because the first fragment supplies the state used
	/// for measuring.
	/// </summary>
	internal void MeasureContent(䮠 content, double availableWidth, out double width, out double height)
	{
		ᲂ text;
		ᲂ.afn[] fragments;
		content.訧(out text, out fragments);
		鯂 workbookState = fragments[0].謮();
		int rotation = 笆.訧(content.轊());
		this.MeasureFragments(䚡.ꃁ, fragments, ref text, workbookState, rotation, availableWidth, out width, out height);
	}

	/// <summary>
	/// A null surface yields the shared 恐.gqv value instead of a new object; the overload below
	/// checks only inner for null.
	/// </summary>
	internal 恐 CreateBrush(GraphicsSurface surface, bool horizontalOnly, bool verticalOnly)
	{
		if (surface != null)
		{
			return new 恐(surface, horizontalOnly, verticalOnly);
		}
		return 恐.gqv;
	}

	internal 恐 CreateBrush(GraphicsSurface inner, GraphicsSurface outer, bool horizontalOnly)
	{
		if (inner != null)
		{
			return new 恐(inner, outer, horizontalOnly);
		}
		return 恐.gqv;
	}

	/// <summary>
	/// Created once through CreateRenderTarget and then reused; 穇 is called on every fetch,
	/// including the first.
	/// </summary>
	internal 彉 GetStandardRenderTarget()
	{
		if (this.standardRenderTarget == null)
		{
			this.standardRenderTarget = this.CreateRenderTarget();
		}
		this.standardRenderTarget.穇();
		return this.standardRenderTarget;
	}

	internal 彉 BeginRender(double opacity, 极 transform)
	{
		彉 renderTarget = this.GetStandardRenderTarget();
		renderTarget.訧(opacity, transform);
		return renderTarget;
	}

	/// <summary>
	/// Puts each of the first lines characters of text on its own line, separated by CRLF, so text
	/// must hold at least that many characters. Example: "abc" with 3 lines gives a, b and c joined
	/// by CRLF, plus a trailing CRLF when appendFinalBreak is set. Zero or fewer lines return text
	/// unchanged.
	/// </summary>
	internal string JoinLines(string text, int lines, bool appendFinalBreak)
	{
		if (lines > 0)
		{
			// The clamp keeps the capacity lines * 3 (one character plus CRLF per line) within int
			// range.
			if (lines > 715827881)
			{
				lines = 715827881;
			}
			int capacity = lines * 3;
			// The builder is kept between calls and cleared each time; ToString copies the result
			// out before it is returned.
			if (this.stringBuilder == null)
			{
				this.stringBuilder = new System.Text.StringBuilder(capacity);
			}
			else
			{
				this.stringBuilder.Length = 0;
				if (this.stringBuilder.Capacity < capacity)
				{
					this.stringBuilder.Capacity = capacity;
				}
			}
			for (int index = 0; index < lines; ++index)
			{
				this.stringBuilder.Append(text[index]);
				if (appendFinalBreak || index < lines - 1)
				{
					this.stringBuilder.Append("\r\n");
				}
			}
			text = this.stringBuilder.ToString();
		}
		return text;
	}

	/// <summary>
	/// When the static value is null, the measurer's 뭷 object, if present, gets its 맕 call first; a
	/// default 够 is created only if the value is still null after that.
	/// </summary>
	internal virtual 够 GetSharedState()
	{
		if (GraphicsAdapter.sharedState == null)
		{
			this.GetMeasurer().뭷()?.맕();
		}
		if (GraphicsAdapter.sharedState == null)
		{
			GraphicsAdapter.sharedState = new 够();
		}
		return GraphicsAdapter.sharedState;
	}

	internal static void ResetSharedState()
	{
		GraphicsAdapter.sharedState = null;
	}

	internal static void SetSharedState(够 state)
	{
		GraphicsAdapter.sharedState = state;
	}

	internal virtual int GetKnownColorArgb(SpreadsheetGear.Color.KnownColor knownColor)
	{
		return SpreadsheetGear.Color.KnownColors.GetArgb(knownColor);
	}

	/// <summary>
	/// Does nothing in the base; NoGraphicsMeasurer overrides it to throw.
	/// </summary>
	internal virtual void EnsureGraphics()
	{
	}

	/// <summary>
	/// Example: with digitWidth 8, 2560 width units × 0.03125 = 80 pixels.
	/// </summary>
	internal int WidthUnitsToPixels(int widthUnits)
	{
		return (int)System.Math.Round(widthUnits * this.pixelsPerWidthUnit);
	}

	internal double WidthUnitsToPixelsExact(double widthUnits)
	{
		return widthUnits * this.pixelsPerWidthUnit;
	}

	/// <summary>
	/// Below 999 rows three digits are reserved, from 999 four, and so on up to seven from 999999.
	/// The width is digits times digitWidth plus digitPadding, rounded up, and halving under
	/// doubleSample undoes the doubled sample. Example: 1500 rows, digitWidth 8, padding 5 gives 4
	/// × 8 + 5 = 37.
	/// </summary>
	internal int GetRowHeaderWidth(int rowCount)
	{
		int digits = 3;
		if (rowCount >= 999)
		{
			digits = 4;
			if (rowCount >= 9999)
			{
				digits = 5;
				if (rowCount >= 99999)
				{
					digits = 6;
					if (rowCount >= 999999)
					{
						digits = 7;
					}
				}
			}
		}
		double width = (double)digits * this.digitWidth;
		if (this.doubleSample)
		{
			width *= 0.5;
		}
		return (int)System.Math.Ceiling(width + this.digitPadding);
	}

	/// <summary>
	/// Both ends are measured from row's own start (RowToPixels), so a position equal to row gives
	/// 0, and fractional positions give offsets inside or past that row.
	/// </summary>
	internal void GetRowPixelSpan(澕 sheet, int row, double from, double to, out int fromPixels, out int toPixels)
	{
		double offset = this.RowToPixels(sheet, row);
		fromPixels = (int)((double)this.RowPositionToPixels(sheet, from) - offset);
		toPixels = (int)((double)this.RowPositionToPixels(sheet, to) - offset);
	}

	internal int GetRowPixelOffset(澕 sheet, int row, double position)
	{
		double offset = this.RowToPixels(sheet, row);
		return (int)((double)this.RowPositionToPixels(sheet, position) - offset);
	}

	internal void GetColumnPixelSpan(澕 sheet, int column, double from, double to, out int fromPixels, out int toPixels)
	{
		double offset = this.ColumnToPixels(sheet, column);
		fromPixels = (int)(this.ColumnPositionToPixels(sheet, from) - offset);
		toPixels = (int)(this.ColumnPositionToPixels(sheet, to) - offset);
	}

	internal int GetColumnPixelOffset(澕 sheet, int column, double position)
	{
		double offset = this.ColumnToPixels(sheet, column);
		return (int)(this.ColumnPositionToPixels(sheet, position) - offset);
	}

	/// <summary>
	/// Splits position into a whole row and a fraction, so 3.25 becomes row 3 and 0.25. Row 0 adds
	/// no base value, and only the fractional part, scaled by the sheet's value for row, is
	/// rounded. A whole-number position returns the same value as RowToPixels.
	/// </summary>
	internal double RowPositionToPixels(澕 sheet, double position)
	{
		int row = (int)position;
		position -= (double)row;
		double pixels = 0.0;
		if (row != 0)
		{
			global::죶.酘(row - 1);
			pixels = (double)sheet.訧(this, 0, row - 1);
		}
		if (position != 0.0)
		{
			global::죶.酘(row);
			pixels += System.Math.Round(sheet.訧(this, row) * position);
		}
		return pixels;
	}

	internal double RowToPixels(澕 sheet, int row)
	{
		return row != 0 ? (double)sheet.訧(this, 0, row - 1) : 0;
	}

	/// <summary>
	/// Same scheme as RowPositionToPixels, using the sheet's column lookups.
	/// </summary>
	internal double ColumnPositionToPixels(澕 sheet, double position)
	{
		int column = (int)position;
		position -= (double)column;
		double pixels = 0.0;
		if (column != 0)
		{
			global::죶.鑭(column - 1);
			pixels = (double)sheet.谵(this, 0, column - 1);
		}
		if (position != 0.0)
		{
			global::죶.鑭(column);
			pixels += System.Math.Round(sheet.蹃(this, column) * position);
		}
		return pixels;
	}

	internal double ColumnToPixels(澕 sheet, int column)
	{
		return column != 0 ? (double)sheet.谵(this, 0, column - 1) : 0;
	}

	/// <summary>
	/// The reverse mapping is left to sheet.谵; PixelOffsetToColumnPosition adds the column's start
	/// first, so its pixels are relative to that column, as GetColumnPixelOffset's result is.
	/// </summary>
	internal double PixelsToColumnPosition(澕 sheet, double pixels)
	{
		return (double)sheet.谵(this, pixels);
	}

	internal double PixelOffsetToColumnPosition(澕 sheet, int column, double pixels)
	{
		return this.PixelsToColumnPosition(sheet, pixels + this.ColumnToPixels(sheet, column));
	}

	/// <summary>
	/// Row counterpart of PixelsToColumnPosition, delegating to sheet.訧.
	/// </summary>
	internal double PixelsToRowPosition(澕 sheet, double pixels)
	{
		return (double)sheet.訧(this, pixels);
	}

	internal double PixelOffsetToRowPosition(澕 sheet, int row, double pixels)
	{
		return this.PixelsToRowPosition(sheet, pixels + this.RowToPixels(sheet, row));
	}

	internal double WidthUnitsToPoints(int widthUnits)
	{
		return (double)widthUnits * this.pixelsPerWidthUnit * this.pointsPerPixelX;
	}

	/// <summary>
	/// Removes the padding plus one point's worth of pixels, divides by the digit width and rounds
	/// to two decimals; widths not above that margin give 0. Example: digitWidth 8, padding 5, 96
	/// dpi, zoom 100: 2112 units are 66 pixels, and (66 − 6.333) / 8 ≈ 7.46 characters.
	/// </summary>
	internal double WidthUnitsToCharacters(int widthUnits)
	{
		double pixels = (double)widthUnits * this.pixelsPerWidthUnit;
		if (pixels > this.digitPadding + this.pixelsPerPointX)
		{
			return System.Math.Round((pixels - (this.digitPadding + this.pixelsPerPointX)) * this.charactersPerPixel, 2);
		}
		return 0.0;
	}

	internal int PixelsToWidthUnits(double pixels)
	{
		return (int)System.Math.Round(pixels * this.widthUnitsPerPixel);
	}

	internal int PixelsToTwipsX(int pixels)
	{
		return (int)System.Math.Round((double)pixels * this.pointsPerPixelX * 20.0);
	}

	internal int PixelsToTwipsY(int pixels)
	{
		return (int)System.Math.Round((double)pixels * this.pointsPerPixelY * 20.0);
	}

	internal int PixelsToTwipsYExact(double pixels)
	{
		return (int)System.Math.Round(pixels * this.pointsPerPixelY * 20.0);
	}

	/// <summary>
	/// Rounds to whole pixels first, so the result lands on a pixel boundary: at 96 dpi and zoom
	/// 100, 10 points are 13.33 pixels, snapped to 13, which is 9.75 points or 195 twips.
	/// </summary>
	internal int PointsToSnappedTwipsX(double points)
	{
		return (int)System.Math.Round(System.Math.Round(points * this.pixelsPerPointX) * this.pointsPerPixelX * 20.0);
	}

	internal int PointsToSnappedTwipsY(double points)
	{
		return (int)System.Math.Round(System.Math.Round(points * this.pixelsPerPointY) * this.pointsPerPixelY * 20.0);
	}

	/// <summary>
	/// Goes through points (0.05 per twip), while TwipsToPixelsY uses the precomputed
	/// pixelsPerTwipY; both include the zoom.
	/// </summary>
	internal int TwipsToPixelsX(int twips)
	{
		return (int)System.Math.Round((double)twips * 0.05 * this.pixelsPerPointX);
	}

	internal int TwipsToPixelsY(int twips)
	{
		return (int)System.Math.Round((double)twips * this.pixelsPerTwipY);
	}

	/// <summary>
	/// Scales relative to 96 dpi and ignores zoom: at 144 dpi, 10 pixels become 15.
	/// </summary>
	internal int ScaleToDpiX(int pixels)
	{
		return (int)System.Math.Round((double)pixels * this.dpiXScale);
	}

	/// <summary>
	/// Uses the raw dpi / 1440 and ignores zoom, unlike TwipsToPixelsX.
	/// </summary>
	internal int TwipsToDevicePixelsX(int twips)
	{
		return (int)System.Math.Round((double)twips * this.devicePixelsPerTwipX);
	}

	internal int TwipsToDevicePixelsY(int twips)
	{
		return (int)System.Math.Round((double)twips * this.devicePixelsPerTwipY);
	}

	internal double TwipsToPointsX(int twips)
	{
		return (double)twips * 0.05;
	}

	internal double TwipsToPointsY(int twips)
	{
		return (double)twips * 0.05;
	}

	/// <summary>
	/// Reverses WidthUnitsToCharacters: 7.46 × 8 + 6.333 ≈ 66.01 pixels, or 2112 units with the
	/// figures above. Zero characters map to 0 rather than to the padding.
	/// </summary>
	internal int CharactersToWidthUnits(double characters)
	{
		if (characters != 0.0)
		{
			return (int)System.Math.Round((characters * this.pixelsPerCharacter + (this.digitPadding + this.pixelsPerPointX)) * this.widthUnitsPerPixel);
		}
		return 0;
	}

	/// <summary>
	/// Passes through whole twips, so the result is always a multiple of 0.05 points.
	/// </summary>
	internal double PixelsToPointsX(int pixels)
	{
		return this.TwipsToPointsX(this.PixelsToTwipsX(pixels));
	}

	internal double PixelsToPointsY(int pixels)
	{
		return this.TwipsToPointsY(this.PixelsToTwipsY(pixels));
	}

	/// <summary>
	/// Rounds to whole width units before converting, so the result can differ slightly from a
	/// direct division by the digit width.
	/// </summary>
	internal double PixelsToCharacters(int pixels)
	{
		return (double)this.WidthUnitsToCharacters(this.PixelsToWidthUnits((double)pixels));
	}

	/// <summary>
	/// Snaps to a whole pixel first; in the 10-point example, 195 twips convert back to 13 pixels.
	/// </summary>
	internal int PointsToPixelsX(double points)
	{
		return this.TwipsToPixelsX(this.PointsToSnappedTwipsX(points));
	}

	internal int PointsToPixelsY(double points)
	{
		return this.TwipsToPixelsY(this.PointsToSnappedTwipsY(points));
	}

	/// <summary>
	/// Adapter for running without a graphics back end: HasGraphics is false, ApplyPageSetup does
	/// nothing, measuring answers only while Synchronize runs Initialize, and the remaining
	/// graphics calls throw InvalidOperationException.
	/// </summary>
	internal class NoGraphicsMeasurer : GraphicsAdapter
	{
		/// <summary>
		/// True only while Synchronize runs, which lets MeasureString and MeasureTextHeight answer
		/// Initialize's calls.
		/// </summary>
		private bool initializing;

		internal NoGraphicsMeasurer()
			: base(false)
		{
		}

		internal override 彉 CreateRenderTarget()
		{
			this.ThrowUnavailable();
			return (彉)null;
		}

		internal override void EnsureGraphics()
		{
			this.ThrowUnavailable();
		}

		internal override void MeasureCellText(糰 cell, ref 糰.CellCursor cursor, SharedFormula style, 鳉 formatter, 炜.䑯 parameters, int availableWidth, out double width, out double height, bool includeFormat)
		{
			width = height = 0.0;
			this.ThrowUnavailable();
		}

		internal override int MeasureTextHeight(䚡 alignment, 鯂 workbookState)
		{
			// Fixed twip heights answered only during initialization: 0x0121 for 䚡.蹃, the
			// alignment Initialize asks for, and 0x012B for any other.
			if (this.IsInitializing())
			{
				switch (alignment)
				{
					case 䚡.蹃:
						return 0x0121;
					default:
						return 0x012B;
				}
			}
			else
			{
				this.ThrowUnavailable();
				return 0;
			}
		}

		internal override 堘 CreatePictureImage(SpreadsheetGear.Shapes.IPictureFormat pictureFormat)
		{
			this.ThrowUnavailable();
			return (堘)null;
		}

		internal override 堘 CreateGraphicImage(SpreadsheetGear.Printing.IGraphic graphic)
		{
			this.ThrowUnavailable();
			return (堘)null;
		}

		internal override GraphicsSurface CreateSurface()
		{
			this.ThrowUnavailable();
			return (GraphicsSurface)null;
		}

		internal override GraphicsSurface CreateAutoShapeSurface(SpreadsheetGear.Shapes.AutoShapeType shapeType)
		{
			this.ThrowUnavailable();
			return (GraphicsSurface)null;
		}

		internal override GraphicsSurface CreateAutoShapeSurface(SpreadsheetGear.Shapes.AutoShapeType shapeType, bool variant)
		{
			this.ThrowUnavailable();
			return (GraphicsSurface)null;
		}

		internal override GraphicsSurface CreateShapeSurface(SpreadsheetGear.Shapes.ShapeType shapeType)
		{
			this.ThrowUnavailable();
			return (GraphicsSurface)null;
		}

		internal override void ApplyPageSetup(SpreadsheetGear.IPageSetup pageSetup)
		{
		}

		/// <summary>
		/// Always uses 96 dpi, and raises initializing only around base.Initialize.
		/// </summary>
		internal override void Synchronize(NameBuilderContext measurer, 鯂 workbookState, bool doubleSample, int zoom)
		{
			this.SetInitializing(true);
			base.Initialize(measurer, workbookState, doubleSample, zoom, 96.0, 96.0);
			this.SetInitializing(false);
		}

		internal override void PrepareChart(SpreadsheetGear.Charts.IChart chart)
		{
			this.ThrowUnavailable();
		}

		internal override void MeasureString(䚡 alignment, string text, 鯂 workbookState, out double width, out double height)
		{
			if (this.IsInitializing())
			{
				// Samples are recognized by exact match with the current mode's sample strings,
				// and any other text gets the one-digit width; the height is the same in every
				// case.
				if (string.Equals(text, this.GetEightDigitSample()))
				{
					width = this.doubleSample ? 127.37849f : 66.13367f;
				}
				else if (string.Equals(text, this.GetSevenDigitSample()))
				{
					width = this.doubleSample ? 112.06725f : 58.47807f;
				}
				else
				{
					width = this.doubleSample ? 20.20008f : 12.54449f;
				}
				height = 19.736970901489258;
			}
			else
			{
				width = height = 0.0;
				this.ThrowUnavailable();
			}
		}

		internal override void MeasureStringInWidth(䚡 alignment, string text, 鯂 workbookState, double availableWidth, out double width, out double height)
		{
			width = height = 0.0;
			this.ThrowUnavailable();
		}

		internal override void MeasureFragments(䚡 alignment, ᲂ.afn[] fragments, ref ᲂ text, 鯂 workbookState, int rotation, double availableWidth, out double width, out double height)
		{
			width = height = 0.0;
			this.ThrowUnavailable();
		}

		internal override void Render(큋 target)
		{
			this.ThrowUnavailable();
		}

		internal override void MeasureVerticalString(䚡 alignment, string text, 鯂 workbookState, out double width, out double height)
		{
			width = height = 0.0;
			this.ThrowUnavailable();
		}

		internal override bool HasGraphics()
		{
			return false;
		}

		internal override void DrawSurfacePath(GraphicsSurface surface, 智 path, double opacity, bool fill, bool stroke)
		{
			this.ThrowUnavailable();
		}

		private bool IsInitializing()
		{
			return this.initializing;
		}

		private void SetInitializing(bool value)
		{
			this.initializing = value;
		}

		/// <summary>
		/// Throws an InvalidOperationException saying the graphics assemblies could not be loaded
		/// and how to add a reference to one of them.
		/// </summary>
		private void ThrowUnavailable()
		{
			throw new System.InvalidOperationException("Unable to load AldaTec.Drawing.dll or AldaTec.Windows.WPF.dll which contain graphics capabilities needed for the current operation.  Add a reference to one of these to your project.  If you still get this exception (common in libraries) try adding a dummy reference such as \"internal static SpreadsheetGear.Drawing.Color _dummyReference;\" for AldaTec.Drawing.dll or \"internal static SpreadsheetGear.Windows.Media.Image _dummyReference = null;\" for AldaTec.Windows.WPF.dll.");
		}
	}
}
