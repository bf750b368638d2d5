using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    public enum OperationDisplayMode
    {
        Modal,
        VisibilityToggle,
    }

    public enum OperationCommand
    {
        Cancel,
        Hide,
    }

    /// <summary>A long-running job with a progress window; built by OperationBuilder or filled in by the caller.</summary>
    public class Operation : IOperation
    {
        internal Func<IOperationProgress, Task> Action;
        internal EventHandler CancelHandler;
        internal OperationDisplayMode DisplayMode;

        public string DestinationTitle { get; set; }
        public string DestinationPath { get; set; }
        public int TotalCount { get; set; }
        public string OperationType { get; set; }
        public string OperationVerb { get; set; }
        public bool Cancelled { get; private set; }

        public virtual void Cancel()
        {
            Cancelled = true;
            CancelHandler?.Invoke(this, EventArgs.Empty);
        }

        public Task ExecuteAsync() => OperationProgress.RunOperationAsync(this, Action, null, true);
    }

    public class OperationBuilder
    {
        private readonly Operation _operation = new Operation();

        public OperationBuilder WithWindowDisplayMode(OperationDisplayMode mode)
        {
            _operation.DisplayMode = mode;
            return this;
        }

        /// <summary>The command's button (Cancel or Hide) runs the handler; the progress window offers it.</summary>
        public OperationBuilder DisableCommandButtonWhile(OperationCommand command, EventHandler handler)
        {
            _operation.CancelHandler += handler;
            return this;
        }

        public OperationBuilder WithOperationName(string name, string windowName)
        {
            _operation.OperationType = name;
            _operation.OperationVerb = name;
            return this;
        }

        public OperationBuilder WithAction(Func<IOperationProgress, Task> action)
        {
            _operation.Action = action;
            return this;
        }

        public Operation Build() => _operation;
    }

    /// <summary>Counts the processed items of an operation and shows them in a ProgressWindow while it runs.</summary>
    public class OperationProgress : IOperationProgress
    {
        private readonly IOperation _operation;
        private ProgressWindow _window;
        private int _processedCount;

        protected OperationProgress(IOperation operation) => _operation = operation;

        public int ProcessedCount => _processedCount;
        public bool DisableCancelButton { get; set; }
        public bool DisableHideButton { get; set; }

        public void Increment()
        {
            int processed = Interlocked.Increment(ref _processedCount);
            _window?.Dispatcher.BeginInvoke(new Action(() =>
            {
                _window.ProgressValue = _operation.TotalCount > 0 ? processed * 100 / _operation.TotalCount : 0;
                _window.ProgressText = $"{_operation.OperationVerb} {processed} / {_operation.TotalCount}";
            }));
        }

        /// <summary>Runs the action; with showProgress a progress window (over owner / ownerHandle) shows the count and offers Cancel.</summary>
        public static async Task RunOperationAsync(IOperation operation, Func<IOperationProgress, Task> action, Window owner, bool showProgress,
            bool modal = false, IntPtr ownerHandle = default)
        {
            var progress = new OperationProgress(operation);
            if (showProgress)
            {
                progress._window = new ProgressWindow
                {
                    Title = operation.OperationType ?? operation.OperationVerb,
                    ProgressText = operation.DestinationTitle ?? operation.DestinationPath,
                    AllowCancel = !progress.DisableCancelButton,
                    CancelTokenSource = new CancellationTokenSource(),
                    Owner = owner,
                };
                progress._window.CancelTokenSource.Token.Register(operation.Cancel);
                if (ownerHandle != IntPtr.Zero)
                    new System.Windows.Interop.WindowInteropHelper(progress._window).Owner = ownerHandle;
                progress._window.Show();
            }
            try
            {
                await action(progress);
            }
            finally
            {
                progress._window?.Close();
            }
        }
    }

    /// <summary>The progress of a file operation (download, copy, upload).</summary>
    public class FileOperationProgress : OperationProgress
    {
        protected FileOperationProgress(IFileOperation operation) : base(operation)
        {
        }
    }
}
