/*
 * Renders and hit-tests one drawing shape, extending the base shape for pictures, comments, text
 * boxes, lines with arrowheads and autoshapes whose fill and outline use separate paths. Setup
 * from an IShape (ᲂ) creates the picture holder for picture shapes, the update pass (ᶉ) builds a
 * text layer for comments and text boxes, and ResetState drops both. UpdateTransform repositions
 * the picture and text layer. Ẑ then draws a compound fill-then-outline path, a single path with
 * optional arrowheads, or, when the path reports 謮(), the picture or text frame. Comment shapes
 * also draw a leader arrow in ᾗ.
 */
using SpreadsheetGear;
using System;
using System.Linq;
using SpreadsheetGear.Shapes;

namespace 䪙.ShapeImpl
{
	internal class 盪 : 茾
	{
		/// <summary>
		/// Created only for picture shapes in ᲂ; ResetState calls 訧() on it before clearing it.
		/// </summary>
		private 娦 picture;
		/// <summary>
		/// Built lazily by UpdateTextLayer for comments and text boxes; while set, GetFillKind
		/// reports 謮.
		/// </summary>
		private 盪.TextLayer textLayer;
		/// <summary>
		/// Rebuilt or cleared by every TryGetArrowLine call, so it only matches the current line
		/// after a successful check.
		/// </summary>
		private ArrowShape.ArrowRenderer arrowRenderer;
		/// <summary>
		/// Reused across draws and cleared when ArrowRenderer.謮 rejects this shape.
		/// </summary>
		private ArrowShape commentArrow;
		private 縛 anchor = null;

		internal 盪(茾.Clock A_0)  :  base(A_0)
		{
		}

		internal override 涫.ShapeKind GetFillKind()
		{
			return (this.textLayer != null) ? 涫.ShapeKind.謮 : base.GetFillKind();
		}

		/// <summary>
		/// Only a picture with a non-null 贼() forwards the visitor; every other case visits
		/// nothing.
		/// </summary>
		internal override void VisitChildren<T>(叼 A_0, Action<T> A_1)
		{
			if (this.picture != null)
			{
				堘 reference = picture.贼();
				if (reference != null)
				{
					reference.訧<T>(A_0, A_1);
					return;
				}
			}
		}

		internal override void ResetState()
		{
			if (this.picture != null)
			{
				picture.訧();
				this.picture = null;
			}
			this.textLayer = null;
			base.ResetState();
		}

		/// <summary>
		/// The tolerance is the larger of A_1 and half of 龺(), e.g. A_1 = 2 and 龺() = 10 gives 5. A
		/// point outside the widened 꼣() box fails before any path is built.
		/// </summary>
		internal override bool TryHitTest(勵 A_0, int A_1, int A_2, int A_3)
		{
			int num = base.龺();
			int a = Math.Max(A_1, num / 2);
			智 value = base.꼣();
			value.謮(a, a);
			bool result = value.谵(A_2, A_3);
			if (result)
			{
				using (恐 reference = ((!this.HasSeparateStrokePath()) ? this.CreatePath(A_0, false) : this.CreateCompoundPath(A_0, base.ꛫ(), false)))
				{
					// When 謮() is true, the bounding-box answer stands.
					if (!reference.謮())
					{
						// If ꛫ() is false the interior test is skipped; otherwise gpt tests the
						// interior and only a miss falls through to the outline test.
						bool flag = !base.ꛫ() || !(result = reference.訧().gpt(A_2, A_3));
						if (flag)
						{
							// Outline tolerance is the larger of 龺() and twice A_1, e.g. 龺() = 10
							// and A_1 = 2 gives 10.
							int a2 = Math.Max(num, A_1 * 2);
							result = reference.訧().gpu(A_2, A_3, a2);
						}
					}
				}
			}
			return result;
		}

		internal override void ᲂ(IShape A_0)
		{
			base.ᲂ(A_0);
			if (base.陻() == ShapeType.Picture)
			{
				IPictureFormat a = A_0.PictureFormat;
				this.picture = new 娦();
				this.picture.訧(base.訧().엡(a));
			}
		}

		internal override void ᶉ(嘊 A_0, 秿 A_1)
		{
			base.ᶉ(A_0, A_1);
			// The text layer is refreshed only when the 秿.谵 bit is set and the shape is a comment
			// or text box.
			if ((A_1 & 秿.谵) != 0)
			{
				ShapeType shapeType = this.陻();
				if (shapeType == ShapeType.Comment || shapeType == ShapeType.TextBox)
				{
					UpdateTextLayer(A_0);
				}
			}
		}

		internal override void Ẑ(嘊 A_0)
		{
			if (this.HasSeparateStrokePath())
			{
				A_0.㦎();

				// Filled with the flag true, then the outline path is drawn with the flag false,
				// so the outline lies over the fill.
				using (恐 p = this.CreateCompoundPath(A_0.鑭(), true, true))
				{
					A_0.婮(this.訧(A_0, p), p.訧());
				}

				using (恐 p = this.CreateCompoundPath(A_0.鑭(), false, true))
				{
					A_0.屼(base.訧(A_0), p.訧());
				}
			}
			else
			{
				using (恐 p = this.CreatePath(A_0.鑭(), true))
				{
					if (!p.謮())
					{
						A_0.㦎();
						Brush material = this.訧(A_0, p);
						慗 background = base.訧(A_0);
						if (this.陻() == ShapeType.Line)
						{
							ILineFormat line;
							// Arrow lines draw the body along a path transformed by the renderer's
							// scale, then the arrowheads in the line colour.
							if (this.TryGetArrowLine(out line))
							{
								唃 p1 = A_0.鑭().쬄(this.陻());
								try
								{
									// The width is clamped to at least 1 before it scales the path
									// and sets the arrowhead pen.
									int num = Math.Max(this.龺(), 1);
									智 s = this.arrowRenderer.訧((double)num);
									A_0.鑭().핊(p1, s, 0.0, this.ꓝ(), this.贼());
									A_0.孵(material, background, p1);
									Color lineColor = 笆.訧(line, false);
									Brush p2 = A_0.䟰(lineColor, true);
									慗 background2 = A_0.䴓(lineColor, (double) num, 凊.訧, 勑.訧, LineDashStyle.Solid);
									this.arrowRenderer.訧(A_0, p2, background2);
								}
								finally
								{
									// Released in finally so the path is freed even if drawing
									// throws.
									p1.ⰳ();
								}
							}
							else
							{
								A_0.孵(material, background, p.訧());
							}
						}
						else
						{
							A_0.孵(material, background, p.訧());
						}
					}
					else
					{
						switch (this.陻())
						{
							case ShapeType.Picture:
							{
								PictureFormatWrapper pictureFormat = this.鲥().PictureFormat as PictureFormatWrapper;
								勵 device = A_0.鑭();
								// Cropped pictures: crop fractions become offsets, the full image
								// extends past the shape by them and the visible box stays the
								// shape size. E.g. Width 100, num4 200, CropLeft 0.1, CropRight
								// 0.05 gives num5 20 and num7 10, so the image starts at -20 with
								// width 130 before device conversion.
								if (pictureFormat.鍦())
								{
									double num2 = this.鲥().Width;
									double a = this.鲥().Height;
									double num3 = pictureFormat.謮(pictureFormat.鉟());
									double num4 = pictureFormat.訧(pictureFormat.酘());
									double num5 = pictureFormat.get_CropLeft() * num4;
									double num6 = pictureFormat.get_CropTop() * num3;
									double num7 = pictureFormat.get_CropRight() * num4;
									double num8 = pictureFormat.get_CropBottom() * num3;
									double num9 = num2 + num7;
									double num10 = a + num8;
									this.picture.謮(-device.謮(num5), -device.訧(num6), device.謮(num9 + num5), device.訧(num10 + num6));
									this.picture.訧(0, 0, device.謮(num2), device.訧(a));
								}
								else
								{
									this.picture.訧(false);
									if (!this.picture.謮().訧())
									{
										this.picture.訧(0, 0, device.謮(this.鲥().Width), device.訧(this.鲥().Height));
									}
								}
								this.picture.홑(A_0, base.謮(A_0), base.訧(A_0));
								break;
							}
							case ShapeType.Comment:
							case ShapeType.TextBox:
								// Without a text layer nothing is drawn.
								if (this.textLayer != null)
								{
									this.textLayer.DrawTextFrame(A_0, base.轊(), base.謮(A_0), base.訧(A_0));
								}
								return;
						}
					}
				}
			}
		}
		protected override void ᾗ(嘊 A_0)
		{
			if (this.陻() == ShapeType.Comment)
			{
				this.DrawCommentArrow(A_0);
			}
		}
		internal override void UpdateTransform(智 A_0)
		{
			base.UpdateTransform(A_0);
			if (this.picture != null)
			{
				((榏) this.picture).訧(this.긜());
			}
			if (this.textLayer != null)
			{
				this.textLayer.UpdateLayout(this.馐().ꇈ());
			}
		}
		/// <summary>
		/// For arrow lines the renderer may replace A_0 through ref before the base call receives
		/// it.
		/// </summary>
		internal override void ApplyArrowHeads(智 A_0)
		{
			ILineFormat aLineFormat;
			if (this.陻() == ShapeType.Line && this.TryGetArrowLine(out aLineFormat))
			{
				嘊 aRender = this.馐().ꇈ();
				this.arrowRenderer.訧(aRender, base.訧(aRender), ref A_0);
			}
			base.ApplyArrowHeads(A_0);
		}
		/// <summary>
		/// Besides the answer, this sets or clears arrowRenderer; a line with no arrowhead at
		/// either end returns false.
		/// </summary>
		private bool TryGetArrowLine(out ILineFormat A_0)
		{
			A_0 = this.鲥().Line;
			if (A_0.BeginArrowheadStyle == ArrowheadStyle.None && A_0.EndArrowheadStyle == ArrowheadStyle.None)
			{
				A_0 = null;
				this.arrowRenderer = null;
				return false;
			}
			this.arrowRenderer = ArrowShape.ArrowRenderer.訧(this, A_0, this.arrowRenderer);
			return true;
		}
		internal override 縛 GetAnchor()
		{
			return this.anchor;
		}
		internal override void SetAnchor(縛 A_0)
		{
			this.anchor = A_0;
		}
		private void UpdateTextLayer(嘊 A_0)
		{
			// The layer is created once and reset by 智() on each later update.
			if (this.textLayer == null)
			{
				this.textLayer = new 盪.TextLayer(this);
			}
			this.textLayer.智();
			ITextFrame textFrame = this.镴();
			if (textFrame != null)
			{
				((珕) this.textLayer).訧(textFrame);
				((珕) this.textLayer).訧(textFrame.HorizontalAlignment);
				((珕) this.textLayer).訧(textFrame.VerticalAlignment);
				this.textLayer.謮(笆.訧(textFrame.Orientation));
			}
			// Since TextLayer.蹃 returns ꃁ for comments and 龺 otherwise, this passes true only for
			// non-comment shapes.
			this.textLayer.鞂(this.textLayer.蹃() == 䚡.龺);
			this.textLayer.贼(true);
			// Both 镴 and 謮 receive the negation of 눸().
			bool value = !this.textLayer.눸();
			this.textLayer.镴(value);
			this.textLayer.謮(value);
			this.textLayer.UpdateLayout(A_0);
		}
		/// <summary>
		/// Only autoshapes whose type 笆.謮 accepts use separate fill and outline paths.
		/// </summary>
		private bool HasSeparateStrokePath()
		{
			return this.陻() == ShapeType.AutoShape && 笆.謮(this.鲥().AutoShapeType);
		}
		private 恐 CreateCompoundPath(勵 A_0, bool A_1, bool A_2)
		{
			唃 p = A_0.짽(this.鲥().AutoShapeType, A_1);
			// A_2 picks 긜() over 꼣() as the transform; A_1 goes to path creation.
			智 feature = A_2 ? this.긜() : this.꼣();
			A_0.핊(p, feature, this.麳(), this.ꓝ(), this.贼());
			return A_0.訧(p, true, true);
		}
		/// <summary>
		/// p is the main path and p2 the second one passed to 訧: a new path built from p for right
		/// triangles, none for the listed flowchart and action-button types, and p itself
		/// otherwise. Shape types other than AutoShape and Line leave p null and skip the
		/// transform.
		/// </summary>
		private 恐 CreatePath(勵 A_0, bool A_1)
		{
			唃 p = null;
			唃 p2 = null;
			ShapeType shapeType = this.陻();
			switch (shapeType)
			{
				case ShapeType.AutoShape:
					p = A_0.죶(this.鲥().AutoShapeType);
					AutoShapeType autoShapeType = this.鲥().AutoShapeType;
					switch (autoShapeType)
					{
						case AutoShapeType.RightTriangle:
							p2 = A_0.쟯();
							p2.gpo(p.ⴺ());
							break;
						case AutoShapeType.FlowChartExtract:
						case AutoShapeType.FlowChartManualOperation:
						case AutoShapeType.FlowChartSort:
						case AutoShapeType.FlowChartPunchedTape:
						case AutoShapeType.FlowChartOffPageConnector:
						case AutoShapeType.FlowChartCollate:
						case AutoShapeType.ActionButtonSound:
						case AutoShapeType.ActionButtonHelp:
						case AutoShapeType.ActionButtonInformation:
						case AutoShapeType.ActionButtonMovie:
						case AutoShapeType.ActionButtonReturn:
						case AutoShapeType.ActionButtonHome:
							break;
						default:
							p2 = p;
							break;
					}
					break;
				case ShapeType.Line:
					p = A_0.쬄(this.陻());
					break;
			}
			智 feature = A_1 ? this.긜() : this.꼣();
			if (p != null)
			{
				A_0.핊(p, feature, this.麳(), this.ꓝ(), this.贼());
			}
			// When p2 is p the shared path is not transformed a second time.
			if (p2 != null && p2 != p)
			{
				A_0.핊(p2, feature, this.麳(), this.ꓝ(), this.贼());
			}
			return A_0.訧(p, p2, true);
		}
		private void DrawCommentArrow(嘊 A_0)
		{
			if (ArrowShape.ArrowRenderer.謮(this))
			{
				if (this.textLayer != null)
				{
					this.textLayer.ApplyTextBehavior(A_0, 䖚.贼);
				}
				A_0.㦎();
				// When 㕲 returns 贼 the arrow is offset by the negated 괕() and 갎(); otherwise no
				// offset is used.
				bool flag = A_0.㕲(this) == 㭔.贼;
				this.commentArrow = ArrowShape.ArrowRenderer.訧(this, this.commentArrow, flag ? -this.괕() : 0, flag ? -this.갎() : 0);
				Color color = 笆.訧(this.鲥().Line, true);
				Brush material = A_0.䟰(color, true);
  				慗 background = A_0.䴓(color, 1.0, 凊.訧, 勑.訧, LineDashStyle.Solid);
				this.commentArrow.訧(A_0, material, background);
				return;
			}
			this.commentArrow = null;
		}
		/// <summary>
		/// Text layer that draws its own 榏 frame before the inherited text drawing.
		/// </summary>
		private class TextLayer : 큋
		{
			private 盪 owner;
			private 榏 frame;

			internal TextLayer(盪 A_0)
			{
				this.owner = A_0;
				this.frame = new 榏();
			}
			internal override 䚡 蹃()
			{
				switch (this.owner.陻())
				{
				case ShapeType.Comment:
					return 䚡.ꃁ;
				}
				return 䚡.龺;
			}
			/// <summary>
			/// The frame sits at 긜(); the text position is then shifted by half the
			/// device-converted value num, e.g. a value converting to 4 gives an offset of -2 on
			/// each axis.
			/// </summary>
			internal void UpdateLayout(嘊 A_0)
			{
				this.bsc();
                智 position = this.owner.긜();
				this.frame.訧(position);
				double num = this.owner.骗().Properties.蹃().谵();
				int x = A_0.鑭().謮(num) / 2;
				int y = A_0.鑭().訧(num) / 2;
                position.謮(-x, -y);
                ((榏) this).訧(position);
				// With 뙔() and 땍() the sizes come from 轊() and 遑(); with 뙔() alone both get the
				// smaller of 谵() and 馐(); otherwise 遑() and 轊() are used in swapped order.
				if (base.ꋏ())
				{
					float a;
					float b;
					if (this.뙔())
					{
						if (this.땍())
						{
							a = position.轊();
							b = position.遑();
						}
						else
						{
							a = (b = Math.Min(((榏) this).谵(), ((榏) this).馐()));
						}
					}
					else
					{
						a = position.遑();
						b = position.轊();
					}
					this.蹃(a);
					this.轊(b);
				}
			}
			/// <summary>
			/// The frame uses the brush and 慗; the base call gets nulls, so it draws only the text.
			/// </summary>
			internal override void DrawTextFrame(嘊 A_0, 퍠 A_1, Brush A_2, 慗 A_3)
			{
				this.frame.홑(A_0, A_2, A_3);
				base.DrawTextFrame(A_0, A_1, null, null);
			}
			internal override void ApplyTextBehavior(嘊 A_0, 䖚 A_1)
			{
				this.frame.ApplyTextBehavior(A_0, A_1);
				base.ApplyTextBehavior(A_0, A_1);
			}
		}
	}
}
