/*
 * Base wrapper that holds an inner object and re-raises its PropertyChanged events as its own,
 * with the wrapper as sender. Subclasses either pass the inner object to the protected constructor
 * or are built by WrapObject, which sets Object after construction.
 */
using System;
using System.ComponentModel;

namespace RallaVik.DMF.Interop
{
    public abstract class ProxyObject : INotifyPropertyChanged
    {
        private ProxyObject()
        {
        }

        protected ProxyObject(object obj)
        {
            Object = obj;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// A null input returns null rather than an empty wrapper, so callers see a missing result
        /// as null.
        /// </summary>
        protected internal static TOutput WrapObject<TOutput>(object obj) where TOutput : ProxyObject, new()
        {
            if (obj == null)
            {
                return default(TOutput);
            }

            var result = new TOutput();
            result.Object = obj;

            return result;
        }

        private object _object;

        protected internal object Object
        {
            get { return _object; }
            // The old object is unhooked before the new one is hooked, so assigning the same
            // object again still leaves exactly one handler.
            protected set
            {
                if (_object != null && _object is INotifyPropertyChanged)
                {
                    ((INotifyPropertyChanged)_object).PropertyChanged -= ObjectPropertyChanged;
                }

                _object = value;

                if (_object != null && _object is INotifyPropertyChanged)
                {
                    ((INotifyPropertyChanged)_object).PropertyChanged += ObjectPropertyChanged;
                }
            }
        }

        internal TOutput Unwrap<TOutput>()
        {
            return (TOutput)Object;
        }

        private void ObjectPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, e);
            }
        }
    }
}
