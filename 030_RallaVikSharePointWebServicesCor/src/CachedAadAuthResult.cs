/*
 * Wraps a token result so the header is derived again on each read; instances come only from Load,
 * and a null result yields a null AuthorizationHeader.
 */
namespace RallaVik.SharePoint.WebServices.Core
{
    public class CachedAadAuthResult
    {
        public AadAuthResult AuthResult { get; }
        public string AuthorizationHeader => AuthResult?.CreateAuthorizationHeader();

        private CachedAadAuthResult(AadAuthResult authResult)
        {
            AuthResult = authResult;
        }

        public static CachedAadAuthResult Load(AadAuthResult authResult) =>
            new CachedAadAuthResult(authResult);
    }
}
