using FenbeRo;
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Windows;

namespace ModelMaker
{
    /// <summary>
    /// A finding holds a severity, a message and a location. The location is either a node object
    /// or, when there is none, a stored name.
    /// </summary>
    public class Problem : IProblem
    {
        private Severity _severity;
        private object _where;

        private string _message;
        private string _friendlyWhere;
        private string _check;

        /// <summary>
        /// Constructible by the engine when a node has been deleted
        /// </summary>
        /// <param name="errorMessage"></param>
        /// <param name="severity"></param>
        [JsonConstructor]
        public Problem(Severity severity, object where, string friendlyWhere, string errorMessage, string check = null)
        {
            _severity = severity;
            _where = where;
            _friendlyWhere = friendlyWhere;
            _message = errorMessage;
            _check = check;
        }

        /// <summary>
        /// No name is stored here. FriendlyWhere reads it from the node each time, so a renamed
        /// node shows its current name.
        /// </summary>
        public Problem(Severity severity, INode where, string message, string check = null)
        {
            _severity = severity;
            _where = where;
            _message = message;
            _check = check;
        }

        /// <summary>
        /// Where stays null, so FriendlyWhere always returns whereName.
        /// </summary>
        public Problem(FenbeRo.Severity severity, string whereName, string message, string check = null)
        {
            _severity = severity;
            _where = null;
            _message = message;
            _friendlyWhere = whereName;
            _check = check;
        }

        public Severity Severity
        {
            get { return _severity; }
        }

        public object Where
        {
            get { return _where; }
        }

        public string Message
        {
            get { return _message; }
        }

        /// <summary>
        /// Short category identifier for this finding (e.g. <c>"syntax"</c>, <c>"units"</c>).
        /// See <see cref="IProblem.Check"/>.
        /// </summary>
        public string Check
        {
            get { return _check; }
        }

        /// <summary>
        /// Dynamic property that finds the object's location at the time of use.
        /// Also tries to mitigate the object being removed from the project after
        /// construction
        /// </summary>
        [JsonIgnore]
        public string FriendlyWhere
        {
            get
            {
                // When there is no location object, the stored name is returned. It is null when
                // the node constructor was given a null node.
                if (_where == null)
                    return _friendlyWhere;
                if (_where is IEquationNode)
                    return ((IEquationNode)_where).Name;
                if (_where is IGroupNode)
                    return ((IGroupNode)_where).FullyQualifiedName;
                // Only equation and group nodes can be named. Any other non-null location throws
                // when read, so readers of this property must catch the exception.
                throw new InvalidOperationException("Cannot process an object of type " + _where.GetType().ToString());
            }
        }
    }
}
