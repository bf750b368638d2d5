/*
 * Holds the action codes for the local service; only one is defined.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public class LocalServiceEnums
    {
        public enum LocalServiceActions
        {
            PersistCachesAndShutdown = 0
        }
    }
}
