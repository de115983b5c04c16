using System;

using SpreadsheetGear;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Shapes;

partial class ShapeContainerDecoder : Disposable
{
#pragma warning disable 1591 // XML Doc Comments

	internal partial class ShapeImpl : IShape, IFactoryChild, IClientShape, IShapeItem, Disposable, TextBody.ITextBodyExtra, IInvalidatable
	{
		/// <summary>
		/// Returns a FormControlType for the current shape.
		/// </summary>
		/// <value>A FormControlType for the current shape.</value>
		public FormControlType FormControlType
		{
			get
			{
				PreEvent();
				if (_obj != null)
				{
					switch (_obj.ClientType)
					{
						case Obj.ObjType.Button:
							return FormControlType.ButtonControl;
						case Obj.ObjType.CheckBox:
							return FormControlType.CheckBox;
						case Obj.ObjType.ComboBox:
							return FormControlType.DropDown;
						case Obj.ObjType.EditBox:
							return FormControlType.EditBox;
						case Obj.ObjType.GroupBox:
							return FormControlType.GroupBox;
						case Obj.ObjType.Label:
							return FormControlType.Label;
						case Obj.ObjType.ListBox:
							return FormControlType.ListBox;
						case Obj.ObjType.OptionButton:
							return FormControlType.OptionButton;
						case Obj.ObjType.ScrollBar:
							return FormControlType.ScrollBar;
						case Obj.ObjType.Spinner:
							return FormControlType.Spinner;
					}
				}
				return FormControlType.None;
			}
		}

		/// <summary>
		/// Returns an IGroupShapes COM object representing the collection of shapes in a group
		/// or null if the current shape is not a group.
		/// </summary>
		/// <value>An IGroupShapes COM object representing the collection of shapes in a group
		/// or null if the current shape is not a group.</value>
		public IGroupShapes GroupItems
		{
			get
			{
				PreEvent();
				if (ChildShapes != null)
					return new GroupItemsWrapper(ChildShapes);
				return null;
			}
		}

		internal DoubleRect Bounds
		{
			get
			{
				return new DoubleRect(Left, Top, Width, Height);
			}
		}

		internal ChartImpl ChartImpl
		{
			get
			{
				return _chart;
			}
		}

		public bool HasChart
		{
			get
			{
				return _chart != null;
			}
		}

		internal double ChildHeight
		{
			get
			{
				return _childAnchor.Height * _parentGroup.Height;
			}
		}

		internal double Height
		{
			get
			{
				if (_clientAnchor != null)
					return _clientAnchor.Height;
				return ChildHeight;
			}
		}

		internal bool SetHeight(double value)
		{
			bool changed = false;
			if (_clientAnchor != null)
			{
				// With the aspect ratio locked, width is scaled by the same factor as height. For
				// example, 100x50 set to height 100 becomes 200x100. A zero height has no ratio,
				// so width takes the new value directly.
				UpdateOriginalSize(IsLockAspectRatio, true);
				if (IsLockAspectRatio)
				{
					// This avoids dividing by zero. A shape with zero height gets a width equal to
					// the requested height.
					if (_clientAnchor.Height == 0.0)
						changed = _clientAnchor.SetWidth(value);
					else
						changed = _clientAnchor.SetWidth(_clientAnchor.Width * (value / _clientAnchor.Height));
				}
				changed |= _clientAnchor.SetHeight(value);
				// Any explicit resize turns auto-size off, so the new size is not recomputed
				// afterwards.
				if (changed)
					_properties.SetAutoSize(false);
			}
			else
			{
				// A child shape is resized by moving its bottom edge in its anchor. The parent
				// group's bounds are re-evaluated between Begin and End and then shrunk to fit the
				// children.
				double childHeight = ChildHeight;
				if (value != childHeight)
				{
					double diff = (value - childHeight);
					_parentGroup.RelativeBoundsBegin();
					_childAnchor.Bottom += diff;
					_parentGroup.RelativeBoundsEnd();
					_parentGroup.ShrinkToFit();
					changed = true;
				}
			}
			if (changed && _obj != null)
				_obj.OnResized();
			return changed;
		}

		/// <summary>
		/// Gets or sets the height of the shape excluding any rotations applied.
		/// </summary>
		double IShape.Height
		{
			get
			{
				PreEvent();
				return Height;
			}
			set
			{
				PreAction(true);
				if (SetHeight(value))
				{
					if (_clientAnchor != null)
						_clientAnchor.InvalidateBounds();
					Invalidate(InvalidatedFlags.Bounds);
				}
			}
		}

		/// <summary>
		/// Gets or sets a value determining if the shape is horizontaled flipped.
		/// </summary>
		/// <value>True if the shape is horizontally flipped; false if it is not.
		/// </value>
		public bool HorizontalFlip
		{
			get
			{
				return IsHorizontalFlip;
			}
			set
			{
				PreAction(false);
				IsHorizontalFlip = value;
				Invalidate(InvalidatedFlags.FlippedRotated);
			}
		}

		/// <summary>
		/// Gets the identifier of the shape.
		/// </summary>
		int IShape.ID { get { return _shapeID; } }

		public ILineFormat Line
		{
			get
			{
				PreEvent();
				// Line formatting for a group applies across all of its items.
				if (IsGroup)
					return GroupItems.Range.Line;
				return new LineFormat(this);
			}
		}

		/// <summary>
		/// Gets or sets a value determining if the shape preserves its aspect ratio when resizing it.
		/// </summary>
		public bool LockAspectRatio
		{
			get
			{
				PreEvent();
				return IsLockAspectRatio;
			}
			set
			{
				PreAction(false);
				IsLockAspectRatio = value;
				Invalidate(InvalidatedFlags.LockAspectRatio);
			}
		}

		internal bool Locked
		{
			get
			{
				return _obj != null && _obj.Locked;
			}
		}

		/// <summary>
		/// Gets or sets a value determining if the shape is locked when sheet protection is
		/// turned on.
		/// </summary>
		bool IShape.Locked
		{
			get
			{
				PreEvent();
				if (_obj != null)
				{
					_obj.CCODrawUpdatePropertiesFromObjData();
					return _obj.Locked;
				}
				return false;
			}
			set
			{
				PreEvent();
				if (_obj != null)
				{
					Worksheet.ValidateWriteable(this);
					_obj.CCODrawUpdatePropertiesFromObjData();
					if (_obj.Locked != value)
					{
						_obj.Locked = value;
						Invalidate(InvalidatedFlags.LockAspectRatio);
					}
				}
			}
		}

		/// <summary>
		/// Gets or sets the name of the shape.
		/// </summary>
		/// <value>The name of the shape.</value>
		public string Name
		{
			get
			{
				PreEvent();
				string name = null;
				int dataRef;
				ShapeProperty props = _properties.TryGetValue(ShapeProperty.PropertyId.ShapeName, out dataRef);
				if (props != null)
					name = props.WStringData;
				// An empty stored name is treated like a missing one, and a default name is built
				// instead. The setter stores "" for null, so clearing the name brings the default
				// back.
				if (name == null || name.Length == 0)
				{
					bool addExtraSpace = true;
					string objText = " ";
					string text;
					NameBuilderContext context;
					if (_obj != null && ToShapeType(_obj.ClientType) != ShapeType.AutoShape)
					{
						text = _obj.ClientTypeAsString;
						if (_obj.ClientType == Obj.ObjType.Text)
							addExtraSpace = false;
					}
					else if (RawType == RawShapeType.Group)
					{
						// A group record without child shapes is reported as a freeform,
						// consistent with the Type property.
						text = _childShapes != null ? "Group" : "Freeform";
					}
					else
					{
						AutoShapeType autoShapeType = ToAutoShapeType(RawType);
						if (autoShapeType == AutoShapeType.Rectangle || autoShapeType == AutoShapeType.Oval || autoShapeType == AutoShapeType.Arc)
							text = autoShapeType.ToString();
						else
						{
							ShapeType shapeType = ToShapeType(RawType);
							if (shapeType == ShapeType.AutoShape || shapeType == ShapeType.Callout)
							{
								switch (autoShapeType)
								{
									// These names have hyphens or punctuation that the
									// case-splitting loop below cannot produce. Hyphens also
									// suppress a space, because the loop splits only where a
									// lowercase letter is followed by an uppercase one.
									case AutoShapeType.NoSymbol: text = "\"No\" Symbol"; break;
									case AutoShapeType.LeftRightArrow: text = "Left-RightArrow"; break;
									case AutoShapeType.LeftUpArrow: text = "Left-UpArrow"; break;
									case AutoShapeType.UpDownArrow: text = "Up-DownArrow"; break;
									case AutoShapeType.LeftRightUpArrow: text = "Left-Right-UpArrow"; break;
									case AutoShapeType.BentUpArrow: text = "Bent-UpArrow"; break;
									case AutoShapeType.LeftRightArrowCallout: text = "Left-Right Arrow Callout"; break;
									case AutoShapeType.UpDownArrowCallout: text = "Up-Down Arrow Callout"; break;
									case AutoShapeType.FlowchartOffpageConnector: text = "Flowchart: Off-pageConnector"; break;
									case AutoShapeType.FlowchartProcess: case AutoShapeType.FlowchartAlternateProcess: case AutoShapeType.FlowchartDecision: case AutoShapeType.FlowchartData:
									case AutoShapeType.FlowchartPredefinedProcess: case AutoShapeType.FlowchartInternalStorage: case AutoShapeType.FlowchartDocument: case AutoShapeType.FlowchartMultidocument:
									case AutoShapeType.FlowchartTerminator: case AutoShapeType.FlowchartPreparation: case AutoShapeType.FlowchartManualInput: case AutoShapeType.FlowchartManualOperation:
									case AutoShapeType.FlowchartConnector: case AutoShapeType.FlowchartCard: case AutoShapeType.FlowchartPunchedTape: case AutoShapeType.FlowchartSummingJunction:
									case AutoShapeType.FlowchartOr: case AutoShapeType.FlowchartCollate: case AutoShapeType.FlowchartSort: case AutoShapeType.FlowchartExtract:
									case AutoShapeType.FlowchartMerge: case AutoShapeType.FlowchartStoredData: case AutoShapeType.FlowchartDelay: case AutoShapeType.FlowchartSequentialAccessStorage:
									case AutoShapeType.FlowchartMagneticDisk: case AutoShapeType.FlowchartDirectAccessStorage: case AutoShapeType.FlowchartDisplay:
										objText = ": "; text = autoShapeType.ToString(); break;
									case AutoShapeType.Star4Point: text = "4-PointStar"; break;
									case AutoShapeType.Star5Point: text = "5-PointStar"; break;
									case AutoShapeType.Star8Point: text = "8-PointStar"; break;
									case AutoShapeType.Star16Point: text = "16-PointStar"; break;
									case AutoShapeType.Star24Point: text = "24-PointStar"; break;
									case AutoShapeType.Star32Point: text = "32-PointStar"; break;
									case AutoShapeType.UTurnArrow: text = "U-TurnArrow"; break;
									case AutoShapeType.ActionButtonBackorPrevious: text = "Action Button: Back or Previous"; break;
									case AutoShapeType.ActionButtonBeginning: text = "Action Button: Beginning"; break;
									case AutoShapeType.ActionButtonCustom: text = "Action Button: Custom"; break;
									case AutoShapeType.ActionButtonDocument: text = "Action Button: Document"; break;
									case AutoShapeType.ActionButtonEnd: text = "Action Button: End"; break;
									case AutoShapeType.ActionButtonForwardorNext: text = "Action Button: Forward or Next"; break;
									case AutoShapeType.ActionButtonHelp: text = "Action Button: Help"; break;
									case AutoShapeType.ActionButtonHome: text = "Action Button: Home"; break;
									case AutoShapeType.ActionButtonInformation: text = "Action Button: Information"; break;
									case AutoShapeType.ActionButtonMovie: text = "Action Button: Movie"; break;
									case AutoShapeType.ActionButtonReturn: text = "Action Button: Return"; break;
									case AutoShapeType.ActionButtonSound: text = "Action Button: Sound"; break;
									default:
										text = autoShapeType.ToString(); break;
								}
							}
							else
								text = shapeType.ToString();
						}

					}
					// The worksheet's shared builder is cleared before use. The built name must be
					// turned into a string before anything else reuses the builder.
					context = Worksheet.NameBuilderContext;
					context.Builder.Clear();
					if (addExtraSpace)
					{
						CharClassifier classifier = context.CharClassifier;
						for (int i = 0; i < text.Length; i++)
						{
							char c = text[i];
							// A space is inserted at each lower-to-upper case boundary, so
							// "RoundedRectangle" becomes "Rounded Rectangle". A separator set to
							// ": " is used only at the first boundary, so "FlowchartProcess"
							// becomes "Flowchart: Process"; later boundaries revert to a single
							// space.
							if (i != 0 && classifier.IsUpper(c) && classifier.IsLower(context.Builder[context.Builder.Length - 1]))
							{
								context.Builder.Append(objText);
								objText = " ";
							}
							context.Builder.Append(c);
						}
					}
					else
						context.Builder.Append(text); // word friendly does not add extra space in this case.
					context.Builder.Append(' ');
					context.Builder.Append(NameID);
					name = context.Builder.ToString();
				}
				return name;
			}
			set
			{
				PreAction(false);
				if (value == null)
					value = "";
				_properties.Set(ShapeProperty.PropertyId.ShapeName, value);
				Invalidate(InvalidatedFlags.STShapeName);
			}
		}

		internal string STShapeName
		{
			get
			{
				string name = null;
				int dataRef;
				ShapeProperty props = _properties.TryGetValue(ShapeProperty.PropertyId.ShapeName, out dataRef);
				if (props != null)
					name = props.WStringData;
				if (name == null || name.Length == 0)
				{
					// When GetDefaultName has no name for this raw type, the display name from
					// Name is used instead.
					name = GetDefaultName(RawType);
					if (name != null)
					{
						NameBuilderContext context = Worksheet.NameBuilderContext;
						context.Builder.Clear();
						context.Builder.Append(name);
						context.Builder.Append(' ');
						context.Builder.Append(NameID);
						name = context.Builder.ToString();
					}
					else
						name = Name;
				}
				return name;
			}
		}
		/// <summary>
		/// The numeric suffix of a default name is the object id when it is positive. Otherwise it
		/// is the shape id minus one, because shape ids start at 1. If neither is positive, it is
		/// the low 10 bits of the drawing id (for example, 0x1405 gives 5).
		/// </summary>
		int NameID { get { int objID = ObjID; return objID > 0 ? objID : (_shapeID > 0 ? _shapeID - 1 : _id & 0x3FF); } }

		/// <summary>
		/// If the shape is part of a grouped set of shapes and it is not a grouped shape itself. Returns
		/// the Shape object for the group.
		/// </summary>
		/// <value>Returns the Shape object for the group or null if not part of a grouped set of shapes.</value>
		public IShape ParentGroup
		{
			get
			{
				return _parentGroup;
			}
		}

		/// <summary>
		/// Gets an IPictureFormat COM object that contains picture-specific properties for
		/// the current shape or null if the current shape is not a picture.
		/// </summary>
		/// <value>An IPictureFormat COM object that contains picture-specific properties for
		/// the current shape or null. If the current shape is not a picture, this property returns null.</value>
		public IPictureFormat PictureFormat
		{
			get
			{
				// The picture format wrapper is created once and cached, and only for pictures;
				// other shapes get null.
				if (Type == ShapeType.Picture && _pictureFormatImpl == null)
					_pictureFormatImpl = new PictureFormatWrapper(this);
				return _pictureFormatImpl;
			}
		}

		internal Obj Obj { get { return _obj; } }

		internal bool HasText { get { return _text != null; } }

		public Placement Placement
		{
			get
			{
				PreEvent();
				if (_clientAnchor != null)
					return _clientAnchor.Placement;
				// A child shape without its own client anchor reports MoveAndSize; any other shape
				// without one reports FreeFloating. Setting Placement has no effect without a
				// client anchor.
				return (IsChild ? Placement.MoveAndSize : Placement.FreeFloating);
			}
			set
			{
				PreAction(false);
				if (_clientAnchor != null)
				{
					// MoveAndSize turns auto-size off, so the size follows the cells.
					if (value == Placement.MoveAndSize)
						_properties.SetAutoSize(false);
					_clientAnchor.Placement = value;
					Invalidate(InvalidatedFlags.Bounds);
				}
			}
		}

		bool IShape.PrintObject
		{
			get
			{
				PreEvent();
				return PrintObject;
			}
			set
			{
				PreAction(false);
				PrintObject = value;
			}
		}

		internal bool PrintObject
		{
			get
			{
				return _obj.PrintObject;
			}
			set
			{
				if (_obj.PrintObject != value)
				{
					_obj.PrintObject = value;
					Invalidate(InvalidatedFlags.PrintObject);
				}
			}
		}

		public ISheet Sheet {get {return Worksheet.Sheet;}}

		public ITextFrame TextFrame
		{
			get
			{
				return new TextFrame(this);
			}
		}

	#region Top

		internal double ChildTop(bool useTopLeftInfluenceReference)
		{
			// A child's position is a fraction of its parent group's size, offset from the
			// parent's origin. For example, with the parent at top 100 and height 200, a relative
			// top of 0.25 gives 150.
			double childRelativeTop = useTopLeftInfluenceReference ? _childAnchor.GetTopOfCell(this) : _childAnchor.Top;
			return _parentGroup.Top + (childRelativeTop * _parentGroup.Height);
		}

		internal double Top
		{
			get
			{
				if (_clientAnchor != null)
					return _clientAnchor.Top;
				return ChildTop(true);
			}
		}

		internal bool SetTop(double value)
		{
			if (_clientAnchor != null)
				return _clientAnchor.SetTop(value);

			double childTop = ChildTop(true);
			if (value != childTop)
			{
				double diff = (value - childTop);
				_parentGroup.RelativeBoundsBegin();
				// Moving a child shifts both edges by the same amount, so its size is unchanged.
				_childAnchor.Top += diff;
				_childAnchor.Bottom += diff;
				_parentGroup.RelativeBoundsEnd();
				_parentGroup.ShrinkToFit();
				return true;
			}
			return false;
		}

		/// <summary>
		/// Gets or sets the top of the shape excluding any rotations applied.
		/// </summary>
		double IShape.Top
		{
			get
			{
				PreEvent();
				double top = Top;
				// For client type 0, the public top excludes the drawing offset. The setter adds
				// the same offset back, so reading and then writing a value leaves the position
				// unchanged.
				if (ClientType == 0)
				{
					float unused, offset;
					GetCCODrawRelativeOffset(Obj, out unused, out offset);
					top -= offset;
				}
				return top;
			}
			set
			{
				PreAction(true);
				if (ClientType == 0)
				{
					float unused, offset;
					GetCCODrawRelativeOffset(Obj, out unused, out offset);
					value += offset;
				}
				if (SetTop(value))
				{
					if (_clientAnchor != null)
						_clientAnchor.InvalidateBounds();
					Invalidate(InvalidatedFlags.Bounds);
				}
			}
		}


		#endregion
		#region TopLeftCell

		/// <summary>
		/// Returns an IRange object that represents the rectangular area that
		/// contains the shape. The top left cell is usually the same as the location
		/// of the shape if the Placement property is MoveAndSize, and is usually
		/// larger than the visible area of the cell when Placement is MoveWithCells.
		/// </summary>
		public IRange TopLeftCell
		{
			get
			{
				PreEvent();
				UpdateStateBounds();
				ClientAnchor topLeftCellAnchor = TopLeftCellAnchor;
				return Worksheet.Cells[topLeftCellAnchor.Row, topLeftCellAnchor.Column];
			}
		}

		#endregion
		#region Type

		internal RawShapeType RawType
		{
			get
			{
				return _type;
			}
			set
			{
				_type = value;
			}
		}

		/// <summary>
		/// Returns a ShapeType constant representing the type of object.
		/// </summary>
		public ShapeType Type
		{
			get
			{
				PreEvent();
				if (RawType == RawShapeType.Group)
					return (_childShapes == null ? ShapeType.FreeForm : ShapeType.Group);
				ShapeType shapeType = ToShapeType(RawType);
				// A callout raw type counts as a callout only when its properties say so;
				// otherwise it is an AutoShape.
				if (shapeType == ShapeType.Callout)
				{
					if (Properties.IsCallout)
						return ShapeType.Callout;
					return ShapeType.AutoShape;
				}
				if (_obj != null)
					return ToShapeType(_obj.ClientType);
				return shapeType;
			}
		}


		#endregion
		#region VerticalFlip

		/// <summary>
		/// Gets or sets a value determining if the shape is vertically flipped.
		/// </summary>
		/// <value>
		/// If set to <c>true</c> shape flipped vertically.
		/// </value>
		public bool VerticalFlip
		{
			get
			{
				return IsVerticalFlip;
			}
			set
			{
				PreAction(false);
				IsVerticalFlip = value;
				Invalidate(InvalidatedFlags.FlippedRotated);
			}
		}

		internal bool IsHorizontalFlip
		{
			get
			{
				return (_flags & Flags.IsHorizontalFlip) != 0;
			}
			set
			{
				if (value)
					_flags |= Flags.IsHorizontalFlip;
				else
					_flags &= ~Flags.IsHorizontalFlip;
			}
		}

		internal bool IsParentGroupHorizontalFlip
		{
			get
			{
				// SpreadsheetML and Drawing ML have *very* different semantics for child
				// shapes which are nested deeper than one level.  With SpreadsheetML, everything a
				// group child is relative to the group *containing* the child *not* the top most
				// group.  So a sub-sub-group child's offset is relative to that sub-sub-group and
				// a sub-sub-sub-group child's offset is relative to the *sub-sub-group* it lives on
				// instead of the top most group.  DrawingML on the other hand anchors everything
				// within a group relative to the top most group.  We want to match Excel here so
				// in some cases we need to check all the parent group's flip state, not just the
				// immediate parents.  Ugly!
				if (_parentGroup != null)
				{
					ShapeImpl parentGroup = _parentGroup;
					bool isParentGroupHorizontalFlip = parentGroup.IsHorizontalFlip;
					while (parentGroup._parentGroup != null)
					{
						// Each further ancestor toggles the result when its own flip is set. For
						// example, with two flipped ancestors the result is false, and with three
						// it is true.
						parentGroup = parentGroup._parentGroup;
						// Ugly, but XOR handles booleans correctly.
						isParentGroupHorizontalFlip = !(isParentGroupHorizontalFlip == parentGroup.IsHorizontalFlip);
					}
					return isParentGroupHorizontalFlip;
				}
				return false;
			}
		}

		internal bool IsVerticalFlip
		{
			get
			{
				return (_flags & Flags.IsVerticalFlip) != 0;
			}
			set
			{
				if (value)
					_flags |= Flags.IsVerticalFlip;
				else
					_flags &= ~Flags.IsVerticalFlip;
			}
		}

		internal bool IsParentGroupVerticalFlip
		{
			get
			{
				if (_parentGroup != null)
				{
					ShapeImpl parentGroup = _parentGroup;
					bool isParentGroupVerticalFlip = parentGroup.IsVerticalFlip;
					while (parentGroup._parentGroup != null)
					{
						parentGroup = parentGroup._parentGroup;
						// The vertical flip follows the same rule as the horizontal flip: the
						// flips of all enclosing groups are combined by XOR, not only the
						// immediate parent's.
						isParentGroupVerticalFlip = !(isParentGroupVerticalFlip == parentGroup.IsVerticalFlip);
					}
					return isParentGroupVerticalFlip;
				}
				return false;
			}
		}

		internal int MsoID {get {return _id;}}

		internal int ShapeID {get {return _shapeID;}} // origin 1, no ObjType equivalent!



		internal double ChildLeft(bool useTopLeftInfluenceReference)
		{
			// A child shapes area is defined relative to the area of its immediately
			// enclosing group.  Eg... a shape which is a child of a group directly on the
			// sheet is positioned relative to the group's upper left corner and not the sheet
			// itself.
			double childRelativeLeft = useTopLeftInfluenceReference ? _childAnchor.GetLeftOfCell(this) : _childAnchor.Left;
			return _parentGroup.Left + (childRelativeLeft * _parentGroup.Width);

		}


		/// <summary>
		/// Gets the left location of the shape (excluding flips and rotations).
		/// </summary>
		internal double Left
		{
			get
			{
				if (_clientAnchor != null)
					return _clientAnchor.Left;
				return ChildLeft(true);
			}
		}

		internal bool SetLeft(double value)
		{
			if (_clientAnchor != null)
				return _clientAnchor.SetLeft(value);

			double childLeft = ChildLeft(true);
			if (value != childLeft)
			{
				double diff = (value - childLeft);
				_parentGroup.RelativeBoundsBegin();
				_childAnchor.Left += diff;
				_childAnchor.Right += diff;
				_parentGroup.RelativeBoundsEnd();
				_parentGroup.ShrinkToFit();
				return true;
			}
			return false;
		}

		/// <summary>
		/// Gets or sets the left of the shape excluding any rotations applied.
		/// </summary>
		double IShape.Left
		{
			get
			{
				PreEvent();
				double left = Left;
				if (ClientType == 0)
				{
					float offset, unused;
					// The offset is removed on read and added on write, so IShape.Left round-trips
					// with the stored Left.
					GetCCODrawRelativeOffset(Obj, out offset, out unused);
					left -= offset;
				}
				return left;
			}

			set
			{
				PreAction(true);
				if (ClientType == 0)
				{
					float offset, unused;
					GetCCODrawRelativeOffset(Obj, out offset, out unused);
					value += offset;
				}
				if (SetLeft(value))
				{
					if (_clientAnchor != null)
						_clientAnchor.InvalidateBounds();
					Invalidate(InvalidatedFlags.Bounds);
				}
			}
		}

		private uint LockDefault
		{
			get
			{
				// Pictures lock their aspect ratio by default.
				return (Type == ShapeType.Picture ? 0x00800080 : 0u);
			}
		}




		internal bool IsLockAspectRatio
		{
			get
			{
				return Properties.GetFlagValue(ShapeProperty.PropertyId.ProtectionBooleans, 0x80, LockDefault);
			}
			set
			{
				Properties.SetFlagValue(ShapeProperty.PropertyId.ProtectionBooleans, 0x80, value);
			}
		}

		public bool Visible
		{
			get
			{
				PreEvent();
				NoteImpl note = Note;
				// A shape attached to a hidden note is reported invisible whatever its own hidden
				// flag says.
				if (note != null && !note.Visible)
					return false;
				Client.Refresh(false);
				return !Hidden;
			}
			set
			{
				PreEvent();
				if (HasChart && _chart.IsLocked)
					throw new System.InvalidOperationException(Worksheet.ErrorMessages.ChartLocked);
				// Hidden equal to the requested visibility means the state is about to change;
				// otherwise nothing is written.
				if (Hidden == value)
				{
					SetVisible(value);
					Invalidate(InvalidatedFlags.Bounds);
				}
			}
		}

		internal PoppedUpState PoppedUp
		{
			get
			{
				return _poppedUp;
			}
			set
			{
				if (PoppedUp != value)
				{
					_poppedUp = value;
					Invalidate(InvalidatedFlags.PoppedUp);
				}
			}
		}

		internal bool Hidden
		{
			get
			{
				return Properties.GetFlagValue(ShapeProperty.PropertyId.GroupShapeBooleans, 0x2, 0x8201);
			}
		}

		internal void SetVisible(bool visible)
		{
			Properties.SetFlagValue(ShapeProperty.PropertyId.GroupShapeBooleans, 0x2, !visible);
		}

		internal double ChildWidth
		{
			get
			{
				return _childAnchor.Width * _parentGroup.Width;
			}
		}

		internal double Width
		{
			get
			{
				if (_clientAnchor != null)
					return _clientAnchor.Width;
				return ChildWidth;
			}
		}

		internal bool SetWidth(double value)
		{
			bool changed = false;
			if (_clientAnchor != null)
			{
				// Width mirrors SetHeight: locking the aspect ratio scales height by
				// newWidth/oldWidth, and a zero width takes the value directly.
				UpdateOriginalSize(true, IsLockAspectRatio);
				if (IsLockAspectRatio)
				{
					if (_clientAnchor.Width == 0.0)
						changed = _clientAnchor.SetHeight(value);
					else
						changed = _clientAnchor.SetHeight(_clientAnchor.Height * (value / _clientAnchor.Width));
				}
				changed |= _clientAnchor.SetWidth(value);
				if (changed)
					_properties.SetAutoSize(false);
			}
			else
			{
				double childWidth = ChildWidth;
				if (value != childWidth)
				{
					double diff = (value - childWidth);
					_parentGroup.RelativeBoundsBegin();
					_childAnchor.Right += diff;
					_parentGroup.RelativeBoundsEnd();
					_parentGroup.ShrinkToFit();
					changed = true;
				}
			}
			if (changed && _obj != null)
				_obj.OnResized();
			return changed;
		}

		/// <summary>
		/// Gets or sets the width of the shape excluding any rotations applied.
		/// </summary>
		double IShape.Width
		{
			get
			{
				PreEvent();
				return Width;
			}
			set
			{
				PreAction(true);
				if (SetWidth(value))
				{
					if (_clientAnchor != null)
						_clientAnchor.InvalidateBounds();
					Invalidate(InvalidatedFlags.Bounds);
				}
			}
		}

		#endregion
		#region Z order

		/// <summary>
		/// Returns the z-order position of this shape where .
		/// (0 = back of stack, and Sheet.Shapes.Count - 1 is the front of the stack.)
		/// </summary>
		public int ZOrderPosition
		{
			get
			{
				PreEvent();
				// The position is taken from the top-level shape list, even for child shapes.
				return _shapes.EnsureCreated(true).FindPosition(this);
			}
		}

		/// <summary>
		/// Moves the shape one position forward in the z-order.
		/// (i.e. in relation to the back of the stack).
		/// </summary>
		public void BringForward()
		{
			PreAction(false);
			// A child shape is reordered only within its parent group.
			if (IsChild)
				_parentGroup.ChildShapes.BringForward(this);
			else
				_shapes.EnsureCreated(true).BringForward(this);
			Invalidate(InvalidatedFlags.ZOrder);
		}

		/// <summary>
		/// Moves the shape to the front of the z-order
		/// (i.e. in relation to the back of the stack).
		/// </summary>
		public void BringToFront()
		{
			PreAction(false);
			if (IsChild)
				_parentGroup.ChildShapes.BringToFront(this);
			else
				_shapes.EnsureCreated(true).BringToFront(this);
			Invalidate(InvalidatedFlags.ZOrder);
		}

		#endregion
		#region Delete

		public void Delete()
		{
			PreAction(false);
			Delete(true);
		}

		/// <summary>
		/// Deletes or undeletes this object and all of it's children.
		/// Always call Dispose after deleting.
		/// </summary>
		/// <param name="delete">true or false</param>
		internal void Delete(bool delete)
		{
			Client.DeleteRecursive(this, delete, InternalDropdownType);
			if (delete)
				Invalidate(InvalidatedFlags.Delete);

			// The shape is marked disposed before its text, chart, object and properties are
			// released, and every reference is cleared at the end. Callers must still call Dispose
			// after Delete.
			_flags |= Flags.Disposed;
			if (_text != null)
				_text.Release();
			if (_chart != null)
				_chart.Delete(delete);
			if (_obj != null)
				_obj.Delete(delete);
			if (_properties != null)
				for (int i = 0; i < _properties.Count; i++)
					_properties[i].Release();

			// The parent is captured before the child loop, because deleting the children can
			// remove this group from its own parent and clear _parentGroup.
			ShapeImpl parentGroup = _parentGroup;
			// A group with children deletes its first child repeatedly, and each child removes
			// itself from this group. The loop ends when the last removal leaves _childShapes
			// null. A group with an empty child list falls through to the branches below instead.
			if (_childShapes != null && _childShapes.Count != 0)
				while (_childShapes != null)
					_childShapes.First.Delete(delete);
			else if (parentGroup != null)
			{
				// A removed child invalidates the cached z-order position, so the next lookup
				// recomputes it.
				_shapes.UpdatedZOrderPos = -1;
				parentGroup.Remove(this, delete);
			}
			else if (_shapes != null && _shapes.First == this)
				_shapes.UpdatedZOrderPos = -1;
			_parentGroup = null;
			_shapes = null;
			_childShapes = null;
			_properties = null;
			_obj = null;
			_chart = null;
			_text = null;
			_disposed = true;
		}


		#endregion
		#region Dispose

		internal void RDispose()
		{
			// Unsupported shapes are torn down through Delete(false) instead of being disposed
			// piece by piece.
			if (_unsupported)
			{
				Delete(false);
				return;
			}

			// The parent is captured before the children are disposed, so the reference stays
			// usable even if disposing the children detaches this shape from its group.
			ShapeImpl parentGroup = _parentGroup; // protect against deallocation of this item while iterating!

			if (_childShapes != null)
			{
				_childShapes.Dispose();
				// Client children are updated only for nested groups, and only when the root flags
				// are clear.
				if (parentGroup != null && Client.GetRootFlags() == 0)
					_childShapes.UpdateClientChildren();
			}
			if (_chart != null)
				_chart.Dispose();

			if (_clientAnchor != null)
				_clientAnchor.UpdateData();
		}

		#endregion

		void IShape.IncrementLeft(double increment)
		{
			PreAction(true);
			((IShape)this).Left = Math.Max(((IShape)this).Left + increment, 0.0);
		}

		void IShape.IncrementTop(double increment)
		{
			PreAction(true);
			((IShape)this).Top = Math.Max(((IShape)this).Top + increment, 0.0);
		}

		void IShape.ScaleHeight(double uniformScale, bool relativeToOriginalSize, ScaleFrom scaleFrom)
		{
			PreAction(true);
			IShape self = this;

			double top = self.Top, oldTop = top;
			double height = self.Height;
			// Scaled sizes are never below 0.5.
			double scaledHeight = Math.Max(height * uniformScale, 0.5);
			double pictureScaledWidth = 0.0;

			if (relativeToOriginalSize && Type == ShapeType.Picture)
			{
				double height1, width1, height2, width2;
				Worksheet.Workbook.GraphicsCore.GetImageDimensions(PictureFormat, out width1, out height1, out width2, out height2);
				// Relative to the original size, a picture's native pixel size is converted to
				// points at 72 per inch. For example, 200 px at 96 dpi with scale 1 gives 150.
				scaledHeight = Math.Max((height1 * 72.0 / height2) * uniformScale, 0.5);
				if (IsLockAspectRatio)
					pictureScaledWidth = Math.Max((width1 * 72.0 / width2) * uniformScale, 0.5);
			}

			if (scaleFrom != ScaleFrom.TopLeft)
			{
				if (scaleFrom == ScaleFrom.Middle)
					oldTop -= (scaledHeight - height) * 0.5;  // we adjust the inputs instead of display, so all APIs get the updated values
				else
					oldTop -= (scaledHeight - height);
			}
			if (top != oldTop)
				self.Top = oldTop;
			if (pictureScaledWidth != 0.0)
			{
				bool oldDefer = IsLockAspectRatio;
				// The lock is turned off so that setting height does not rescale width before the
				// exact picture width is applied. It is restored afterwards.
				IsLockAspectRatio = false; // we need to force the size to match and not have it resized by width
				self.Height = scaledHeight;
				self.Width = pictureScaledWidth;
				IsLockAspectRatio = oldDefer;
			}
			else if (height != scaledHeight)
				self.Height = scaledHeight;
		}

		void IShape.ScaleWidth(double uniformScale, bool relativeToOriginalSize, ScaleFrom scaleFrom)
		{
			PreAction(true);
			IShape self = this;

			double left = self.Left, oldLeft = left;
			double width = self.Width;
			double scaledWidth = Math.Max(width * uniformScale, 0.5);
			double pictureScaledHeight = 0.0;

			if (relativeToOriginalSize && Type == ShapeType.Picture)
			{
				double height1, width1, height2, width2;
				Worksheet.Workbook.GraphicsCore.GetImageDimensions(PictureFormat, out width1, out height1, out width2, out height2);
				scaledWidth = Math.Max((width1 * 72.0 / width2) * uniformScale, 0.5);
				if (IsLockAspectRatio)
					pictureScaledHeight = Math.Max((height1 * 72.0 / height2) * uniformScale, 0.5);
			}

			if (scaleFrom != ScaleFrom.TopLeft)
			{
				if (scaleFrom == ScaleFrom.Middle)
					oldLeft -= (scaledWidth - width) * 0.5;
				else
					oldLeft -= (scaledWidth - width);
			}
			if (left != oldLeft)
				self.Left = oldLeft;
			if (pictureScaledHeight != 0.0)
			{
				bool oldDefer = IsLockAspectRatio;
				IsLockAspectRatio = false;  // we need to force the size to match and not have it resized by height
				self.Height = pictureScaledHeight;
				self.Width = scaledWidth;
				IsLockAspectRatio = oldDefer;
			}
			else if (width != scaledWidth)
				self.Width = scaledWidth;
		}

		public void Select(bool replace)
		{
			PreEvent();
			Worksheet.ValidateNotHidden(this);
			// Selection is refused when the chart protects its selection or embedded charts are
			// protected.
			if ((HasChart && Chart.ProtectSelection) || ClientChart != null && ClientChart.IsEmbeddedChartsProtected())
				throw new System.InvalidOperationException(Worksheet.ErrorMessages.SelectionLocked);
			Worksheet.WorksheetWindowInfo.SetSelection(new ShapeRange(Client, this), replace);
		}

		/// <summary>
		/// Moves the shape one position backward in the z-order
		/// (i.e. in relation to the back of the stack).
		/// </summary>
		public void SendBackward()
		{
			PreAction(false);
			if (IsChild)
				_parentGroup.ChildShapes.SendBackward(this);
			else
				_shapes.EnsureCreated(true).SendBackward(this);
			Invalidate(InvalidatedFlags.ZOrder);
		}

		/// <summary>
		/// Moves the shape to the back of the z-order
		/// (i.e. in relation to the back of the stack).
		/// </summary>
		public void SendToBack()
		{
			PreAction(false);
			if (IsChild)
				_parentGroup.ChildShapes.SendToBack(this);
			else
				_shapes.EnsureCreated(true).SendToBack(this);
			Invalidate(InvalidatedFlags.ZOrder);
		}
	}

#pragma warning restore 1591 // XML Doc Comments
}
