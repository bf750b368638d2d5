/*
 * Base for the tool's dialogs: removes the title-bar icon once the native window exists and shows
 * a modal error dialog when a menu response reports an error.
 */
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;
using RallaVik.DMF.PnpCore.Domain.Response;
using System;
using System.Windows;
using System.Windows.Interop;

namespace RallaVik.Solutions.Provisioning.View
{
    public class ChildWindow : Window
    {
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            // Runs after base handling, when the window handle exists.
            WindowUtility.RemoveIcon(this);
        }

        public void HandleMenuResponseError(UIMenuResponse menuResponse)
        {
            var exception = new ApplicationException(menuResponse.ErrorMessage);

            Log.FullLog(exception.ToString());
            Log.TempLog(exception.Message);

            ErrorView errorView = new ErrorView();
            errorView.evvm.ErrorTitle = "Menu Loading Error";
            WindowUtility.SetProcessMainWindowOwner(errorView);

            // Blocks until the error view is closed.
            errorView.ShowDialog();
        }
    }
}
