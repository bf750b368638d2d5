/*
 * Process-wide registry that maps each prompt type to one credential provider, read by
 * AadAuthentication to find the Azure AD provider. The dictionary is created on the first
 * registration, and a later registration for the same type replaces the earlier one.
 */
using System.Collections.Generic;

namespace RallaVik.SharePoint.WebServices.Core
{
    using System;

    public static class CredentialProviders
    {
        public static Dictionary<PromptTypes, ICredentialProvider> RegisteredCredentialPromptProviders { get; set; }

        public static void RegisterCredentialPromptProvider(PromptTypes type, ICredentialProvider provider, ICookieProvider cookieProvider = null)
        {
            // cookieProvider is only required when PromptTypes.Claims
            if (type == PromptTypes.Claims && cookieProvider == null)
            {
                throw new ArgumentNullException("You must set the cookieProvider argument if prompt type is Claims.");
            }

            // Assigned for every type, so registering a non-Claims provider without a cookie
            // provider clears any CookieProvider it already had.
            provider.CookieProvider = cookieProvider;

            if (RegisteredCredentialPromptProviders == null)
            {
                RegisteredCredentialPromptProviders = new Dictionary<PromptTypes, ICredentialProvider>();
            }
            if (RegisteredCredentialPromptProviders.ContainsKey(type))
            {
                RegisteredCredentialPromptProviders.Remove(type);
            }
            RegisteredCredentialPromptProviders.Add(type, provider);
        }
    }    
}
