/*
 * Pairs a path with the server it lives on; both are fixed at construction.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public class FileServer
    {
        public FileServer(string path, Server server)
        {
            Path = path;
            Server = server;
        }

        public string Path { get; private set; }
        public Server Server { get; private set; }
    }
}
