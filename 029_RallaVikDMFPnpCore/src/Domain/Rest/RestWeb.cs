/*
 * Web details read from a REST response: title, login name and URL, as strings.
 */
namespace RallaVik.DMF.PnpCore.Domain.Rest
{
    public class RestWeb
    {
        public string Title { get; set; }
        public string LoginName { get; set; }
        public string Url { get; set; }
    }
}
