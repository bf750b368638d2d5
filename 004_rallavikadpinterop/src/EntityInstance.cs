/*
 * Holds one entity's ID, name, url and the entity type it belongs to.
 */
namespace rallavik.adp.interop
{
    public class EntityInstance
    {
        public string ID {get;set;}
        public string Name {get;set;}
        public virtual string Url {get;set;}
        public EntityType Type {get;set;}  
    }
}
