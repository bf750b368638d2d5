namespace RallaVik.Solutions.Provisioning
{
    /// <summary>
    /// A server the user signs in to, with the account signed in there (null when none).
    /// </summary>
    public class Server
    {
        public Server(string name, string url, string username)
        {
            Name = name;
            Url = url;
            Username = username;
        }

        public string Name { get; }

        public string Url { get; }

        public string Username { get; set; }
    }
}
