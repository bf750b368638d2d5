using System;
using Microsoft.Office.Core;
using LorneLor;
using System.Windows.Forms;
using System.Windows;
using log4net;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Class that encapuslates the handling of the command bars within RallaVik DMF.  Command bars are handled differently within
    /// each of the hosts.
    /// </summary>
    public abstract class CommandBarsManager
    {
        #region Private Fields
        private CommandBars _activeCommandBars;
        #endregion
        public event EventHandler OnUpdate;
        #region Constructor
        public CommandBarsManager( )
        { }
        #endregion
        #region Public Properties

        public CommandBars ActiveCommandBars
        {
            get { return this._activeCommandBars; }
        }
        #endregion
        private void OnActiveCommandBarsUpdate()
        {
            // Raising only when there are subscribers avoids invoking a null delegate.
            if (OnUpdate != null)
            {
                OnUpdate(this, EventArgs.Empty);
            }
        }
    }
}
