/*
 * Base for bindable models: raises PropertyChanged with the caller's member name and captures the
 * dispatcher synchronization context, so subclasses can post work to the UI thread.
 */
using System.Runtime.CompilerServices;
using System.Threading;

namespace RallaVik.DMF.FirstRun.UI
{
    using System.ComponentModel;

    public abstract class ModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected SynchronizationContext Context { get; }

        /// <summary>
        /// Installs Experience.DispatcherSyncContext on the constructing thread. First access runs
        /// Experience's static constructor, which reads Application.Current.
        /// </summary>
        public ModelBase()
        {
            SynchronizationContext.SetSynchronizationContext(Experience.DispatcherSyncContext);
            Context = SynchronizationContext.Current;
        }

        protected void OnPropertyChanged([CallerMemberName] string propertyName = "")
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
