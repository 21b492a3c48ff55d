using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Linq.Expressions;

namespace UI.Helpers
{
    /// <summary>
    /// Keeps property values by name and raises PropertyChanged on every set. A property that was
    /// never set reads as default(T). Values may be set from worker threads.
    /// </summary>
    public abstract class PropertyChangedNotification : INotifyPropertyChanged
    {
        private readonly ConcurrentDictionary<string, object> _values = new ConcurrentDictionary<string, object>();

        public event PropertyChangedEventHandler PropertyChanged;

        protected T GetValue<T>(Expression<Func<T>> property)
        {
            return _values.TryGetValue(GetPropertyName(property), out var value) ? (T) value : default(T);
        }

        protected void SetValue<T>(Expression<Func<T>> property, T value)
        {
            var name = GetPropertyName(property);
            _values[name] = value;
            NotifyPropertyChanged(name);
        }

        protected void NotifyPropertyChanged<T>(Expression<Func<T>> property)
        {
            NotifyPropertyChanged(GetPropertyName(property));
        }

        protected void NotifyPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        private static string GetPropertyName<T>(Expression<Func<T>> property)
        {
            return ((MemberExpression) property.Body).Member.Name;
        }
    }
}
