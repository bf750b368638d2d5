namespace RallaVik.DMF.Cache
{
    public static class ILazyCacheObjectExtensions
    {
        /// <summary>
        /// Gets the value of the cached object, if available.
        /// </summary>
        /// <typeparam name="T">The expected type of the value.</typeparam>
        /// <param name="lazyCacheObject">The lazy cached object.</param>
        /// <returns>The value, or default(T) if the value is not set or is not of type T</returns>
        public static T GetValue<T>(this ILazyCacheObject lazyCacheObject)
        {
            T value;

            // Reading Value forces evaluation. It may run the factory and rethrow its exception. A
            // null object or null value yields default(T).
            var cachedValue = lazyCacheObject?.Value;
            if (cachedValue is T)
                value = (T)cachedValue;
            else
                return default(T);

            return value;
        }
    }

    public interface ILazyCacheObject
    {
        bool IsValueCreated { get; }

        object Value { get; }
    }
}
