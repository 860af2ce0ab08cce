using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using System.Linq.Expressions;

namespace FatturaElettronicaCommon
{
    /// <summary>
    /// Base of the bound models and view models: keeps the property values by name and raises
    /// PropertyChanged. The callers raise the change themselves after SetValue.
    /// </summary>
    public abstract class NotifyUIBase : INotifyPropertyChanged
    {
        readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// False once a value changes; the owner sets it back after saving. Not public, so EF does
        /// not map it.
        /// </summary>
        protected bool Saved { get; set; }

        string _progressInfo;

        /// <summary>
        /// Progress text that the logic gives its owner; a plain field, so it neither marks an
        /// edit nor becomes an EF column.
        /// </summary>
        [NotMapped]
        public string ProgressInfo
        {
            get { return _progressInfo; }
            set { _progressInfo = value; RaisePropertyChanged("ProgressInfo"); }
        }

        /// <summary>The expression only names the property: it is not evaluated.</summary>
        protected T GetValue<T>(Expression<Func<T>> property)
        {
            object value;
            return _values.TryGetValue(nomeProprieta(property), out value) ? (T)value : default(T);
        }

        protected void SetValue<T>(Expression<Func<T>> property, T value)
        {
            if (!Equals(GetValue(property), value))
                Saved = false;
            _values[nomeProprieta(property)] = value;
        }

        protected void RaisePropertyChanged<T>(Expression<Func<T>> property)
        {
            RaisePropertyChanged(nomeProprieta(property));
        }

        protected void RaisePropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        static string nomeProprieta(LambdaExpression property)
        {
            return ((MemberExpression)property.Body).Member.Name;
        }
    }
}
