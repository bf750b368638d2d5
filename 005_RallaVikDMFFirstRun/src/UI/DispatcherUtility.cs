using System;
using System.Windows;
using System.Windows.Threading;

namespace RallaVik.DMF.FirstRun.UI
{
    /// <summary>
    /// This class proivdes a wrapper around the <see cref="Dispatcher"/>
    ///     object for easier marshalling calls across the UI dispatcher.
    /// 
    /// This approach adds a <see cref="DispatcherPriority"/> so can be tuned based
    ///     on requirements (e.g. a mouse move triggering drawing may make sense at
    ///     a different priority to intialisation of a data bound control).
    /// 
    /// It also contains a helper class so for anonymous methods you don't need to
    ///     explicitly declare the <code>Invoke</code>.
    /// </summary>
    public static class DispatcherUtility
    {
        /// <summary>
        /// Get and set the priority for calls through the dispatcher.
        /// </summary>
        public static DispatcherPriority Priority { get; set; }

        /// <summary>
        /// Priority is process-wide, so changing it affects every later call from any caller.
        /// </summary>
        static DispatcherUtility()
        {
            Priority = DispatcherPriority.Background;
        }

        /// <summary>
        /// Marshall a call to the UI thread asynchonously to avoid deadlocking.
        /// </summary>
        /// <param name="action">The method to invoke.</param>
        [System.Diagnostics.DebuggerStepThrough]
        public static DispatcherOperation BeginInvoke(Action action)
        {
                // Returns at once. An exception thrown by action surfaces on the dispatcher
                // thread, not to the caller.
                return Application.Current.Dispatcher.BeginInvoke(Priority, action);
        }

        /// <summary>
        /// Marshall a call to the UI thread and block until the call is complete.
        /// </summary>
        /// <param name="method">The method to invoke.</param>
        [System.Diagnostics.DebuggerStepThrough]
        public static T Invoke<T>(Func<T> method)
        {
            // On the UI thread the method runs inline instead of being queued at Priority.
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                // From another thread this blocks until the dispatcher has run the call at
                // Priority. At Background priority that means waiting for pending input and
                // rendering.
                var invokable = new InvokableFunction<T>(method);
                InvokeOnUIThread(invokable);
                return invokable.Result;
            }
            return method();
        }

        /// <summary>
        /// Marshalling hepler class.
        /// </summary>
        internal abstract class InvokableBase
        {
            public Exception Exception { get; private set; }

            protected InvokableBase()
            {
            }

            [System.Diagnostics.DebuggerStepThrough]
            public void Invoke()
            {
                // The exception is captured on the UI thread so it does not escape into the
                // dispatcher loop; it is rethrown on the calling thread.
                try
                {
                    InvokeMethod();
                }
                catch (Exception ex)
                {
                    Exception = ex;
                }
            }

            protected abstract void InvokeMethod();
        }

        /// <summary>
        /// Marshalling helper class.
        /// </summary>
        internal class InvokableAction : InvokableBase
        {
            private readonly Action _a;

            public InvokableAction(Action a)
            {
                _a = a;
            }

            [System.Diagnostics.DebuggerStepThrough]
            protected override void InvokeMethod()
            {
                _a();
            }
        }

        /// <summary>
        /// Marshalling helper class.
        /// </summary>
        internal class InvokableFunction<T> : InvokableBase
        {
            private readonly Func<T> _fn;

            public T Result { get; private set; }

            public InvokableFunction(Func<T> fn)
            {
                _fn = fn;
            }

            [System.Diagnostics.DebuggerStepThrough]
            protected override void InvokeMethod()
            {
                Result = _fn();
            }
        }

        [System.Diagnostics.DebuggerStepThrough]
        private static void InvokeOnUIThread(InvokableBase invokable)
        {
            Application.Current.Dispatcher.Invoke(
                Priority,
                new Action(() => invokable.Invoke()));

            if (invokable.Exception != null)
            {
                // Thrown on the calling thread, with the original exception and its stack trace
                // kept as the inner exception.
                throw WrapException(invokable.Exception);
            }
        }

        [System.Diagnostics.DebuggerStepThrough]
        private static Exception WrapException(Exception inner)
        {
            Exception wrappedException;
            try
            {
                var type = inner.GetType();
                var args = new object[] { inner.Message, inner };
                wrappedException = (Exception)Activator.CreateInstance(type, args);
            }
            catch
            {
                try
                {
                    var type = inner.GetType();
                    var args = new object[] { inner };
                    wrappedException = (Exception)Activator.CreateInstance(type, args);
                }
                catch
                {
                    wrappedException = new System.Reflection.TargetInvocationException(inner);
                }
            }

            return wrappedException;
        }
    }

}
