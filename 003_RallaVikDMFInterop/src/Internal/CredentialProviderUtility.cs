/*
 * Registers credential prompt providers. The credential and web prompts are added only when
 * missing; the modern authentication provider is added whenever its setting is on.
 */
using System.IO;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF;

namespace RallaVik.DMF.Interop.Internal
{
  internal static class CredentialProviderUtility
  {
    internal static void EnsureProviders()
    {
      // The null check guards the first registration; after it, the web prompt check reads the
      // registry without one.
      if (CredentialProviders.RegisteredCredentialPromptProviders == null ||
          !CredentialProviders.RegisteredCredentialPromptProviders.ContainsKey(PromptTypes.CredentialPrompt))
        CredentialProviders.RegisterCredentialPromptProvider(PromptTypes.CredentialPrompt, new CredentialPrompt());
      if (!CredentialProviders.RegisteredCredentialPromptProviders.ContainsKey(PromptTypes.WebPrompt))
        CredentialProviders.RegisterCredentialPromptProvider(PromptTypes.WebPrompt, new ClaimsWebPrompt(), new WindowsCookieProvider());

      // Registered on every call with no existence check; its token cache is a TokenCache folder
      // under the Windows cache location.
      if (DMFSettings.Current.EnableModernAuthentication.Value)
        CredentialProviders.RegisterCredentialPromptProvider(PromptTypes.ModernAuthentication, 
          new DMFAadProvider(Path.Combine(WindowsUtils.CacheLocation(), "TokenCache"), DMFSettings.Current.UseAuthenticationBroker.Value, DMFApplication.JoinableTaskFactory));
    }
  }
}
