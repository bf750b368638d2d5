/*
 * Extension methods over Office DocumentProperties that turn lookup and add failures into defaults
 * instead of exceptions. TryGetProperty is the base: indexing an unknown name throws, so it maps
 * any failure to null. The get, exists and delete helpers then test for that null.
 * TrySetPropertyValue writes directly into an existing string property. Otherwise it stores the
 * value as text from Convert.ToString.
 */
using System;
using Microsoft.Office.Core;

namespace rallavik.office.utilities
{
    public static class DocumentPropertiesExtensions
    {
        public static T TryGetPropertyValue<T>(this DocumentProperties properties, object index, T defaultValue = default(T))
        {
            try
            {
                DocumentProperty prop = properties.TryGetProperty(index);
                if (prop != null)
                {
                    // The cast to T is inside the try, so a stored value of another type also
                    // yields defaultValue; asking for int from a string property returns the
                    // default.
                    return (T)prop.Value;
                }
                return defaultValue;
            }
            catch
            {
                return defaultValue;
            }
        }

        public static void TrySetPropertyValue<T>(this DocumentProperties properties, string name, T value)
        {
            // There is no catch around the prop.Value assignment below, so a failing assignment
            // reaches the caller.
            DocumentProperty prop = properties.TryGetProperty(name);
            if (prop != null)
            {
                if (prop.Type != MsoDocProperties.msoPropertyTypeString)
                {
                    // data type mismatch prevents setting new string value in existing property
                    // delete existing property first and then add property with proper string data type
                    properties.TryDelete(name);
                    properties.TryAddProperty(name, Convert.ToString(value));
                }
                else
                {
                    prop.Value = value;
                }
            }
            else
            {
                properties.TryAddProperty(name, Convert.ToString(value));
            }

        }

        public static DocumentProperty TryGetProperty(this DocumentProperties properties, object index)
        {
            try
            {
                return properties[index];
            }
            catch
            {
                return null;
            }
        }

        public static bool Exists(this DocumentProperties properties, object index)
        {
            return properties.TryGetProperty(index) != null;
        }

        public static void TryDelete(this DocumentProperties properties, object index)
        {
            DocumentProperty prop = properties.TryGetProperty(index);
            if (prop != null)
            {
                prop.Delete();
            }
        }

        private static void TryAddProperty(this DocumentProperties properties, string name, string value)
        {
            try
            {
                // Adds an unlinked string property, with Type.Missing filling the link-source
                // argument. Any failure is swallowed, so the property may simply not be added.
                properties.Add(name, false, MsoDocProperties.msoPropertyTypeString, value, Type.Missing);
            }
            catch
            {
            }
        }
    }
}
