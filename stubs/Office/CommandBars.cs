// Stand-in for Microsoft.Office.Core.CommandBars (Office interop, not served here).
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    public delegate void _CommandBarsEvents_OnUpdateEventHandler();

    public interface CommandBars
    {
        void ExecuteMso(string idMso);
        bool GetEnabledMso(string idMso);
        event _CommandBarsEvents_OnUpdateEventHandler OnUpdate;
    }

    /// <summary>In memory: the host application says which commands are enabled and carries them out.</summary>
    public class CommandBarsClass : CommandBars
    {
        private readonly Func<string, bool> _enabled;
        private readonly Action<string> _execute;

        public CommandBarsClass(Func<string, bool> enabled, Action<string> execute)
        {
            _enabled = enabled;
            _execute = execute;
        }

        public event _CommandBarsEvents_OnUpdateEventHandler OnUpdate;

        public bool GetEnabledMso(string idMso) => _enabled(idMso);

        public void ExecuteMso(string idMso)
        {
            // As in Office, a disabled command fails.
            if (!_enabled(idMso))
                throw new COMException($"The command '{idMso}' is not enabled.", unchecked((int)0x80004005));
            _execute(idMso);
            Update();
        }

        /// <summary>Raised by the host whenever its command state may have changed, as Office does.</summary>
        public void Update() => OnUpdate?.Invoke();
    }
}
