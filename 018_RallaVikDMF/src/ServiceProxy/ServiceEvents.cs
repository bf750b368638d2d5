/*
 * Gives one static entry point to the three callback event singletons, each returned from its
 * class's Current property.
 */
namespace RallaVik.DMF.ServiceProxy
{
    public static class ServiceEvents
    {
        public static LocalServiceEvents LocalService => LocalServiceEvents.Current;
        public static RegistryServiceEvents RegistryService => RegistryServiceEvents.Current;
        public static DMFServiceEvents DMFService => DMFServiceEvents.Current;
    }
}
