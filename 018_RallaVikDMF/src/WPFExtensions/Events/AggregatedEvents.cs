/*
 * Holds two plain event-argument types for account sign-in and sign-out. Each carries the server
 * involved, and the sign-in type also carries the signed-in account.
 */
namespace RallaVik.DMF.WPFExtensions.Events
{
    public class AggregatedEvents
    {
        public AggregatedEvents()
        {
        }
        
        public class UserSignInEventArgs : System.EventArgs
        {
            public UserSignInEventArgs(ServiceTypes.Identity.Account account, Extensibility.IServer server)
            {
                Account = account;
                Server = server;
            }

            public Extensibility.IServer Server { get; }
            
            public ServiceTypes.Identity.Account Account { get; }

        }
        

        /// <summary>
        /// Carries only the server, because no account is attached once a user has signed out.
        /// </summary>
        public class UserSignOutEventArgs : System.EventArgs
        {
            public UserSignOutEventArgs( Extensibility.IServer server)
            {
                Server = server;
            }

            public Extensibility.IServer Server { get; }
        }
    }
}
