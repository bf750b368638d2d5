/*
 * Asks the local DMF service to run a named tree, item or ribbon command. The enum overloads turn
 * the command into its name and attach a fixed category. The public string overload maps the
 * interop CommandCategory to the WPF one by member name. All paths end in one private method,
 * which builds a RemoteCommand and sends it over a local service channel. Disposing only sets a
 * flag.
 */
namespace RallaVik.DMF.Interop
{
    using System;
    using RallaVik.DMF.Interop.Types;
    using RallaVik.DMF.ServiceProxy;
    using RallaVik.DMF.ServiceTypes.ServiceContracts;

    public class RemoteCommandManager : IDisposable
    {
        public bool _disposed { get; private set; }

        public void ExecuteCommand(TreeCommands command, object parameter = null, long targetWindowHandle = 0L)
        {
            // Enum.GetName returns null for a value that is not a defined TreeCommands member, and
            // that null is sent on as the command name.
            this.ExecuteCommand(Enum.GetName(typeof(TreeCommands), command), RallaVik.DMF.WPFExtensions.Commands.CommandCategory.Tree, parameter, targetWindowHandle);
        }

        public void ExecuteCommand(ItemCommands command, object parameter = null, long targetWindowHandle = 0L)
        {
            this.ExecuteCommand(Enum.GetName(typeof(ItemCommands), command), RallaVik.DMF.WPFExtensions.Commands.CommandCategory.Item, parameter, targetWindowHandle);
        }

        public void ExecuteCommand(RibbonCommands command, object parameter = null, long targetWindowHandle = 0L)
        {
            this.ExecuteCommand(Enum.GetName(typeof(RibbonCommands), command), RallaVik.DMF.WPFExtensions.Commands.CommandCategory.Ribbon, parameter, targetWindowHandle);
        }

        public void ExecuteCommand(string name, CommandCategory category, object parameter = null, long targetWindowHandle = 0L)
        {
            RallaVik.DMF.WPFExtensions.Commands.CommandCategory commandCategory;
            // Converts between the two category enums by member name. A category value with no
            // name, or a name missing from the WPF enum, throws ArgumentOutOfRangeException.
            if (!Enum.TryParse(Enum.GetName(typeof(CommandCategory), category), out commandCategory))
            {
                throw new ArgumentOutOfRangeException("category");
            }
            this.ExecuteCommand(name, commandCategory, parameter, targetWindowHandle);
        }

        private void ExecuteCommand(string name, RallaVik.DMF.WPFExtensions.Commands.CommandCategory category, object parameter, long targetWindowHandle = 0L)
        {
            // Each call runs on a channel obtained through RunOnChannel. targetWindowHandle
            // defaults to 0 and is passed on unchanged.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(delegate (ILocalDMFServiceNoCallBack proxy)
            {
                proxy.ExecuteCommand(new RallaVik.DMF.WPFExtensions.Commands.RemoteCommand(name, category, parameter, targetWindowHandle));
            });
        }

        public void Dispose()
        {
            this.Dispose(true);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Only records that disposal happened; this class releases no resources here.
            this._disposed = true;
        }
    }
}
