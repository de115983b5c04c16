using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq.Expressions;
using System.Windows;

namespace UINext.Helpers
{
    /// <summary>
    /// Calls handlers when named properties of a model change, without the model keeping the
    /// watcher (or its owner) alive: it listens through WPF's weak PropertyChangedEventManager.
    /// A change with an empty property name (everything changed) calls every handler.
    /// </summary>
    public class WeakPropertyWatcher<T> : IWeakEventListener where T : class
    {
        private readonly WeakReference<T> _source;
        private readonly Action<T, string> _anyPropertyChanged;
        private readonly Dictionary<string, List<Action<T>>> _handlers = new Dictionary<string, List<Action<T>>>();

        /// <summary>
        /// anyPropertyChanged, when given, is called first for every change, with its property name.
        /// </summary>
        public WeakPropertyWatcher(T source, Action<T, string> anyPropertyChanged = null)
        {
            Validator.Validate(source, nameof(source));
            _source = new WeakReference<T>(source);
            _anyPropertyChanged = anyPropertyChanged;
            if (source is INotifyPropertyChanged notifying)
            {
                PropertyChangedEventManager.AddListener(notifying, this, string.Empty);
            }
        }

        public WeakPropertyWatcher<T> RegisterHandler(Expression<Func<T, object>> property, Action<T> handler)
        {
            Validator.Validate(handler, nameof(handler));
            var name = PropertyName(property);
            if (!_handlers.TryGetValue(name, out var list))
            {
                _handlers.Add(name, list = new List<Action<T>>());
            }
            list.Add(handler);
            return this;
        }

        /// <summary>
        /// Runs the handlers of one property as if it had changed.
        /// </summary>
        public void Force(Expression<Func<T, object>> property)
        {
            OnPropertyChanged(PropertyName(property));
        }

        bool IWeakEventListener.ReceiveWeakEvent(Type managerType, object sender, EventArgs e)
        {
            OnPropertyChanged(((PropertyChangedEventArgs)e).PropertyName);
            return true;
        }

        private void OnPropertyChanged(string propertyName)
        {
            if (!_source.TryGetTarget(out var source))
            {
                return;
            }
            _anyPropertyChanged?.Invoke(source, propertyName);
            if (string.IsNullOrEmpty(propertyName))
            {
                foreach (var list in _handlers.Values)
                {
                    list.ForEach(h => h(source));
                }
            }
            else if (_handlers.TryGetValue(propertyName, out var list))
            {
                list.ForEach(h => h(source));
            }
        }

        private static string PropertyName(Expression<Func<T, object>> property)
        {
            Validator.Validate(property, nameof(property));
            var body = property.Body is UnaryExpression convert ? convert.Operand : property.Body;
            if (body is MemberExpression member)
            {
                return member.Member.Name;
            }
            throw new ArgumentException("The expression must name a property, as in x => x.Name.", nameof(property));
        }
    }
}
