/*
 * Wraps Lazy<T> so cached entries of any T are readable through non-generic ILazyCacheObject.
 */
using System;

namespace RallaVik.DMF.Cache
{
    public class LazyCacheObject<T> : Lazy<T>, ILazyCacheObject
    {
        object ILazyCacheObject.Value => Value;

        bool ILazyCacheObject.IsValueCreated => IsValueCreated;

        public LazyCacheObject(Func<T> valueFactory) : base(valueFactory) { }
    }
}
