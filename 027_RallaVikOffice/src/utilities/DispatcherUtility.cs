/*
 * Runs delegates on the WPF UI thread of Application.Current at a shared Priority, which defaults
 * to Background. Invoke and Invoke<T> call the delegate directly when already on that thread.
 * Otherwise they wrap it in an Invokable object, run it synchronously through the dispatcher, and
 * rethrow any exception it captured on the calling thread. BeginInvoke queues the delegate without
 * waiting, so the caller never sees its exceptions. Application.Current must exist before any
 * call.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Threading;

namespace rallavik.office.utilities
{
    public static class DispatcherUtility
    {
        /// <summary>
        /// Shared static state, so changing it affects every later dispatch from any thread.
        /// </summary>
        public static DispatcherPriority Priority { get; set; }

        static DispatcherUtility()
        {
            Priority = DispatcherPriority.Background;
        }

        [DebuggerStepThrough]
        public static void BeginInvoke(Action action)
        {
            Application.Current.Dispatcher.BeginInvoke(Priority, action);
        }

        [DebuggerStepThrough]
        public static void Invoke(Action action)
        {
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                InvokableAction invokable = new InvokableAction(action);
                InvokeOnUIThread(invokable);
                return;
            }

            action();
        }

        [DebuggerStepThrough]
        public static T Invoke<T>(Func<T> method)
        {
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                InvokableFunction<T> invokable = new InvokableFunction<T>(method);
                InvokeOnUIThread(invokable);
                return invokable.Result;
            }

            return method();
        }

        [DebuggerStepThrough]
        private static void InvokeOnUIThread(InvokableBase invokable)
        {
            // InvokableBase.Invoke catches the delegate's exception instead of letting it escape
            // into the dispatcher, so it can be rethrown here on the caller's thread.
            Application.Current.Dispatcher.Invoke(Priority, (Action)(() => invokable.Invoke()));

            if (invokable.Exception != null)
            {
                throw WrapException(invokable.Exception);
            }
        }

        [DebuggerStepThrough]
        private static Exception WrapException(Exception inner)
        {
            Exception result = null;
            try
            {
                // Builds a new exception of the same type with the original as InnerException, so
                // callers' catch clauses still match and the UI-thread stack trace is kept inside.
                // The (message, inner) constructor is tried first, then (inner).
                // TargetInvocationException is used when the type has neither.
                result = (Exception)Activator.CreateInstance(inner.GetType(), inner.Message, inner);
            }
            catch
            {
                try
                {
                    result = (Exception)Activator.CreateInstance(inner.GetType(), inner);
                }
                catch
                {
                    result = new System.Reflection.TargetInvocationException(inner);
                }
            }

            return result;
        }

        internal abstract class InvokableBase
        {

            public Exception Exception { get; private set; }

            [DebuggerStepThrough]
            public void Invoke()
            {
                try
                {
                    InvokeMethod();
                }
                catch (Exception e)
                {
                    Exception = e;
                }
            }

            protected abstract void InvokeMethod();
        }

        internal class InvokableAction : InvokableBase
        {
            Action a;

            public InvokableAction(Action a)
            {
                this.a = a;
            }

            [DebuggerStepThrough]
            protected override void InvokeMethod()
            {             
                a();
            }
        }

        internal class InvokableFunction<T> : InvokableBase
        {
            Func<T> fn;
            public T Result { get; private set; }

            public InvokableFunction(Func<T> fn)
            {
                this.fn = fn;
            }

            [DebuggerStepThrough]
            protected override void InvokeMethod()
            {               
                Result = fn();
            }
        }
    }
}
