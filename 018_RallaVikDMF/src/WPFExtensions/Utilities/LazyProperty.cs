using System;
using System.Threading.Tasks;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// A value made by a factory on first read (or in the background on request) that can also be
    /// set, or reset to default, directly.
    /// </summary>
    public class LazyProperty<T>
    {
        private readonly Func<T> _factory;
        private readonly object _lock = new object();
        private Task<T> _creation;
        private T _value;

        public LazyProperty(Func<T> factory)
        {
            _factory = factory;
        }

        public bool IsValueCreated { get; private set; }

        public T Value
        {
            get
            {
                Task<T> creation;
                lock (_lock)
                {
                    if (IsValueCreated) return _value;
                    creation = _creation;
                }

                return creation != null ? creation.GetAwaiter().GetResult() : Set(_factory());
            }
            set => Set(value);
        }

        /// <summary>Marks the value as created with default(T).</summary>
        public void SetDefaultValue() => Set(default);

        /// <summary>
        /// Starts creating the value on a pool thread unless it exists or is being made; onCreated
        /// runs once it is there. valueWasImmediatelyAvailable tells whether it already was.
        /// </summary>
        public void EnsureValueCreatedAsync(out bool valueWasImmediatelyAvailable, Action onCreated)
        {
            Task<T> creation;
            lock (_lock)
            {
                valueWasImmediatelyAvailable = IsValueCreated;
                if (valueWasImmediatelyAvailable) return;
                creation = _creation ??= Task.Run(() => Set(_factory()));
            }

            creation.ContinueWith(_ => onCreated?.Invoke(), TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private T Set(T value)
        {
            lock (_lock)
            {
                _value = value;
                IsValueCreated = true;
                _creation = null;
                return value;
            }
        }
    }
}
