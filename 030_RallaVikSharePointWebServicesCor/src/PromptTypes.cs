namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Kinds of credential prompt providers; the second name of each kind is the one callers of
    /// the other version register under.
    /// </summary>
    public enum PromptTypes
    {
        WindowsPrompt,
        ClaimsPrompt,
        AzureActiveDirectory,
        CredentialPrompt = WindowsPrompt,
        Claims = ClaimsPrompt,
        WebPrompt = ClaimsPrompt,
        ModernAuthentication = AzureActiveDirectory
    }
}
