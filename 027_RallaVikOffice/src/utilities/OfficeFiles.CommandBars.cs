using System;
using System.Reflection;

namespace rallavik.office.utilities
{
    public abstract partial class OfficeFiles
    {
        /// <summary>
        /// Listens to the application's current command bars, so edit-mode changes of the active file are seen;
        /// any earlier binding is dropped first.
        /// </summary>
        protected void BindCommandBarsOnUpdate()
        {
            lock (_commandBarUpdateLock)
            {
                TryRemoveCommandBarsOnUpdateHandler();
                try
                {
                    _bars = OfficeApplication.CommandBars;
                    _bars.OnUpdate += CommandBars_OnUpdate;
                }
                catch (Exception ex)
                {
                    _bars = null;
                    log.Error(MethodBase.GetCurrentMethod().Name, ex);
                }
            }
        }

        protected void TryRemoveCommandBarsOnUpdateHandler()
        {
            lock (_commandBarUpdateLock)
            {
                if (_bars == null)
                {
                    return;
                }
                try
                {
                    _bars.OnUpdate -= CommandBars_OnUpdate;
                }
                catch (Exception ex)
                {
                    log.Error(MethodBase.GetCurrentMethod().Name, ex);
                }
                _bars = null;
            }
        }
    }
}
