/*
 * Generic envelope that carries a payload of type T in a property named d.
 */
namespace RallaVik.DMF.PnpCore.Domain.Rest
{
    public class JsonWrapper<T>
    {
        public T d { get; set; }
    }
}
