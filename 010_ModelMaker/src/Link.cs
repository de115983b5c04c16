using ModelMaker;

namespace ModelMaker
{
    /// <summary>
    /// A link indicates a connection between two nodes
    /// </summary>
    public class Link<TItem> : UndoableObject
    {
        private bool _visible;
        private TItem _origin, _destination;

        /// <summary>
        /// Mark the link as visible or not for drawing
        /// </summary>
        public bool Visible
        {
            get { return _visible; }
            set { Set<bool>(nameof(Visible), ref _visible, value, UndoRedoVisible); }
        }

        /// <summary>
        /// Writes the field directly rather than through the property, so restoring a state does
        /// not pass through Set again.
        /// </summary>
        private void UndoRedoVisible(bool state)
        {
            _visible = state;
        }


        /// <summary>
        /// The node the link starts at
        /// </summary>
        public TItem Origin
        {
            get { return _origin; }
            set { Set<TItem>(nameof(Origin), ref _origin, value, UndoRedoOrigin); }
        }

        /// <summary>
        /// Same direct write as UndoRedoVisible.
        /// </summary>
        private void UndoRedoOrigin(TItem state)
        {
            _origin = state;
        }

        /// <summary>
        /// The node the link points to
        /// </summary>
        public TItem Destination
        {
            get { return _destination; }
            set { Set<TItem>(nameof(Destination), ref _destination, value, UndoRedoDestination); }
        }

        private void UndoRedoDestination(TItem state)
        {
            _destination = state;
        }

        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        public Link()
        {
            // Visible starts false; the other constructors call this one to set it to true.
            Visible = true;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="origin">Origin of the link</param>
        /// <param name="destination">Destination of the link</param>
        public Link(TItem origin, TItem destination) : this()
        {
            Origin = origin;
            Destination = destination;
        }

        /// <summary>
        /// Copy constructor.  Caller must handle any logic that links are connecting 
        /// two items on the same diagram, since an item cannot link to itself.
        /// </summary>
        /// <param name="prototype">A link to copy</param>
        public Link(Link<TItem> prototype) : this()
        {
            // Copies both ends only; Visible is not copied. A null prototype throws.
            Origin = prototype.Origin;
            Destination = prototype.Destination;
        }
        #endregion
    }
}
