using System;
using FenbeRo;

namespace ModelMaker
{
    /// <summary>
    /// Model Maker Link
    /// </summary>
    [Serializable]
    public class MMLink : Link<Node>, IMMLink, IEquatable<MMLink>
    {
        #region Private Fields

        private IProject _parent;
        #endregion

        #region Properties

        /// <summary>
        /// The Parent of the link is the same as the parent of the Origin.
        /// </summary>
        public IProject Parent
        {
            get { return _parent; }
            set
            {
                // Parent may be assigned only while UIGlobals.PauseUpdates is true. Otherwise it
                // is set only by the two-node constructor.
                if (!UIGlobals.PauseUpdates)
                    throw new InvalidOperationException("Cannot set the parent property directly");
                _parent = value;
            }
        }

        /// <summary> WPF links can be selected </summary>
        public bool Selected { get; set; }

        #endregion

        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        public MMLink()
        { }

        /// <summary>
        /// Constructor
        /// Updates the incoming/outgoing links lists for the nodes
        /// </summary>
        /// <param name="source">Origin of the link</param>
        /// <param name="destination">Destination of the link</param>
        public MMLink(Node source, Node destination)
            : base(source, destination)
        {
            // The base constructor has already stored both ends when these checks run. Every check
            // comes before the nodes' lists are touched, so a rejected link is never left in
            // either list.
            if (source == null)
                throw new ArgumentNullException(nameof(source));

            if (destination == null)
                throw new ArgumentNullException(nameof(destination));

            if (source.Equals(destination))
                throw new InvalidOperationException("Link Origin " + source.Name + " and Destination " + destination.Name + " may not be the same.");

            if (!source.AllowOutgoingLinks)
                throw new InvalidOperationException("Origin node does not allow outgoing links.");

            if (!destination.AllowIncomingLinks)
                throw new InvalidOperationException("Destination node does not allow incoming links.");

            if(source.Parent == null || destination.Parent == null)
                throw new InvalidOperationException("Cannot link items not on a diagram");

            if (source.Parent != destination.Parent)
                throw new InvalidOperationException("Cannot link two items on different diagrams");

            // Add to linking lists
            source.OutgoingLinks.Add(this);
            destination.IncomingLinks.Add(this);

            // Written to the field because the Parent setter throws unless updates are paused.
            _parent = source.Parent;
        }

        /// <summary>
        /// Copy constructor.  Caller must handle any logic that links are connecting 
        /// two items on the same diagram, since an item cannot link to itself.
        /// </summary>
        /// <param name="prototype">A link to copy</param>
        public MMLink(MMLink prototype)
            : base(prototype)
        { }
        #endregion

        #region Object Overrides

        /// <summary>
        /// Returns a value indicating whether another object is equal to the current object.
        /// </summary>
        /// <param name="other">Other object to be compared</param>
        public override bool Equals(object other)
        {
            MMLink otherAsLink = other as MMLink;
            // Null and non-MMLink objects compare unequal here. The typed overload below reads
            // other.Origin and so needs a non-null argument.
            return otherAsLink != null && Equals(otherAsLink);
        }

        /// <summary>
        /// Equals method to check if two MMLinks have the same origin and destination
        /// </summary>
        /// <param name="other">Other object to be compared</param>
        public bool Equals(MMLink other)
        {
            //need special checks for any nulls
            if (Origin != null)
            {
                // Equality uses only Origin and Destination. Visible, Selected and Parent are
                // ignored, and two null ends count as equal.
                if (!Origin.Equals(other.Origin))
                    return false;
            }
            else
            {
                if (other.Origin != null)
                    return false;
            }

            if (Destination != null)
            {
                if (!Destination.Equals(other.Destination))
                    return false;
            }
            else
            {
                if (other.Destination != null)
                    return false;
            }
            return true;
        }
        #endregion

        #region IMMLink<Node> Properties

        bool IMMLink.Visible
        {
            get
            {
                return Visible;
            }
            set
            {
                Visible = value;
            }
        }

        IEquationNode IMMLink.Origin
        {
            get
            {
                return Origin as IEquationNode;
            }
        }

        IEquationNode IMMLink.Destination
        {
            get
            {
                return Destination as IEquationNode;
            }
        }
        #endregion

        #region Public Methods


        /// <summary> Sets the Visible property of both ends to true.  </summary>
        public void ShowBothEnds()
        {
            // Both ends must be set, so this throws after Unlink.
            Origin.Visible = true;
            Destination.Visible = true;
        }
        #endregion

        #region Internal Methods

        /// <summary>
        /// Remove a MMLink from the diagram.
        /// </summary>
        public void Unlink()
        {
            // Removes the link from the node lists before clearing the ends, because the ends are
            // the only way back to those lists.
            if (Origin != null)
                Origin.OutgoingLinks.Remove(this);

            if (Destination != null)
                Destination.IncomingLinks.Remove(this);

            Origin = null;
            Destination = null;
        }
        #endregion
    }
}
