using Microsoft.Identity.Client.Broker;
using Microsoft.Identity.Client;

namespace RallaVik.SharePoint.WebServices.Core
{
    internal static class PublicClientApplicationBuilderExtensions
    {
        /// <summary>
        /// The Windows broker is added only when the provider asks for it and the current user is
        /// not an administrator; otherwise the builder is returned unchanged.
        /// </summary>
        public static PublicClientApplicationBuilder WithWindowsBroker(this PublicClientApplicationBuilder builder, AadProvider provider)
        {
            if (!provider.UseBroker || IsElevatedUser())
            {
                return builder;
            }

            return builder.WithBroker(new BrokerOptions(BrokerOptions.OperatingSystems.Windows));
        }

        private static bool IsElevatedUser()
        {
            return NativeMethods.IsUserAnAdmin();
        }
    }
}
