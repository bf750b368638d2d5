using System;
using RallaVik.DMF;
using LorneLor;
using System.Windows.Interop;
using System.Windows;


namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Provides base class for the management of a RallaVik Office host.  Sub-classes will provide
    /// properties and methods specific to an Office product such as Outlook, Word or Excel.
    /// </summary>
    public abstract class DmfManagerBase:MarshalByRefObject
    {

        #region Protected Methods

        /// <summary>
        /// Gets the main window handle.
        /// </summary>
        /// <returns>
        /// A hwnd to the main Window
        /// </returns>
        protected abstract nint GetWindowHandle();
        protected abstract string GetApplicationName();
        protected abstract string GetApplicationVersion();
        protected abstract string GetSupportedFileTypes();
        #endregion

        #region Internal Methods
        internal RallaVikSettings GetSettings()
        {
            
            // Settings that are already initialised take priority; the new instance below is built
            // only when none exist yet.
            if (CommonFunctions.settingsInitialized())
            {                
                return CommonFunctions.getSettings();
                
            }
            // This needs a running WPF application whose resources define _DMF_BrandNameLong,
            // otherwise the lookup or ToString fails.
            return new RallaVikSettings(Application.Current.Resources["_DMF_BrandNameLong"].ToString(), GetApplicationName(), GetApplicationVersion(), "[DMF]/[DMFPro]");
        }
        #endregion
    }
}
