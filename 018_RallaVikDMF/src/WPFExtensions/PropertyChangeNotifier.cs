using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Class watches DependencyProperty on a source and raises an event whenever
    /// the property value changes.
    /// </summary>
    public sealed class PropertyChangeNotifier : DependencyObject, IDisposable
    {
        /// <summary>
        /// Dependency Property that we're going to attach to in
        /// order to monitor for property changes
        /// </summary>
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register(
                "Value",
                typeof(object),
                typeof(PropertyChangeNotifier),
                 new FrameworkPropertyMetadata(null,
                    new PropertyChangedCallback(OnPropertyChanged)));

        /// <summary>
        /// Held weakly so PropertySource reports null once the source has been collected.
        /// </summary>
        private WeakReference _propertySource;

        /// <summary>
        /// Monitor for changes to a DependencyObject Property (passed as an instance)
        /// Captures the PropertyName passed in
        /// </summary>
        /// <param name="propertySource">Source object that should be monitored for a property change</param>
        /// <param name="path">Path to the DependencyProperty to be monitored including its name. ie. Text</param>
        public PropertyChangeNotifier(DependencyObject propertySource, string path)
            : this(propertySource, new PropertyPath(path))
        {
        }

        /// <summary>
        /// Monitor for changes in a DependencyProperty from an instance of itself
        /// </summary>
        /// <param name="propertySource">Source object that should be monitored for a property change</param>
        /// <param name="property">The DependencyProperty to monitor.</param>
        public PropertyChangeNotifier(DependencyObject propertySource,
                                      DependencyProperty property)
            : this(propertySource, new PropertyPath(property))
        {
        }

        /// <summary>
        /// Monitor for changes to a DependencyObject Property (passed as an instance)
        /// Captures the PropertyName passed in
        /// </summary>
        /// <param name="propertySource">Source object that should be monitored for a property change</param>
        /// <param name="property">Path to the DependencyProperty to be monitored including its name. ie. Text</param>
        public PropertyChangeNotifier(DependencyObject propertySource, PropertyPath property)
        {
            if (propertySource == null)
            {
                throw new ArgumentNullException("propertySource");
            }

            _propertySource = new WeakReference(propertySource);

            // A real binding on the local Value property lets WPF's own change tracking raise
            // OnPropertyChanged whenever the source property changes.
            Binding binding = new Binding();
            binding.Path = property ?? throw new ArgumentNullException("property");
            // OneWay, so read-only properties such as actual sizes can be watched too.
            binding.Mode = BindingMode.OneWay;
            binding.Source = propertySource;
            // attach the binding (real binding on a local property)
            BindingOperations.SetBinding(this, PropertyChangeNotifier.ValueProperty, binding);
        }

        /// <summary>
        /// Runs on every change of Value, including the first transfer during the constructor. That
        /// first change happens before any handler can subscribe, so it is not seen. Handlers read
        /// the new value from Value.
        /// </summary>
        private static void OnPropertyChanged(
            DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            PropertyChangeNotifier target = (PropertyChangeNotifier)d;
            target.ValueChanged?.Invoke(target, EventArgs.Empty);
        }

        /// <summary>
        /// The Source DependencyObject instance - the object who's property
        /// we're watching
        /// </summary>
        public DependencyObject PropertySource
        {
            get
            {
                try
                {
                    // Target can still come back null after IsAlive, so the "as" cast keeps the
                    // result null-safe.
                    return _propertySource.IsAlive ? _propertySource.Target as DependencyObject : null;
                }
                catch
                {
                    return null;
                }
            }
        }

        [Description("Returns / sets the value of the property")]
        [Category("Behavior")]
        [Bindable(true)]
        public object Value
        {
            get { return GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        public event EventHandler ValueChanged;

        public void Dispose()
        {
            // Clearing the binding resets Value to null. If Value held something, this raises
            // ValueChanged one last time. Subscribed handlers are not removed.
            BindingOperations.ClearBinding(this, PropertyChangeNotifier.ValueProperty);
        }
    }
}
