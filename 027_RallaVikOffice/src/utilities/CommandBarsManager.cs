/*
 * Abstract holder of the active Office CommandBars collection. Only subclasses can replace it,
 * through the protected setter, and listeners subscribe to the OnUpdate event.
 */
using System;
using Microsoft.Office.Core;

namespace rallavik.office.utilities
{
    public abstract class CommandBarsManager
    {
        private CommandBars _activeCommandBars;
        public event EventHandler OnUpdate;

        public CommandBarsManager()
        { }

        public CommandBars ActiveCommandBars
        {
            get { return this._activeCommandBars; }
            protected set { this._activeCommandBars = value; }
        }

        private void OnActiveCommandBarsUpdate()
        {
            if (OnUpdate != null)
                OnUpdate(this, EventArgs.Empty);
        }
    }
}
