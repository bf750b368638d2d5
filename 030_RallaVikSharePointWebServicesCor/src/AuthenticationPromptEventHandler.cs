namespace RallaVik.SharePoint.WebServices.Core
{
    public delegate void AuthenticationPromptEventHandler();
}
