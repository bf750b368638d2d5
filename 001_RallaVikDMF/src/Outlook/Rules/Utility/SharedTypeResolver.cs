using System;

using System.Linq;

using System.Reflection;

using System.Runtime.Serialization;

using System.Xml;



namespace RallaVik.DMF.Outlook.Rules.Utility

{

    /// <summary>
    /// Lets data-contract serialization round-trip types missing from the known-types list by
    /// writing the type's full name, with its assembly's full name as namespace.
    /// </summary>
    public class SharedTypeResolver : DataContractResolver

    {

        /// <summary>
        /// Always returns true; known types keep their normal contract name.
        /// </summary>
        public override bool TryResolveType(Type type, Type declaredType, DataContractResolver knownTypeResolver, out XmlDictionaryString typeName, out XmlDictionaryString typeNamespace)

        {

            typeName = null;

            typeNamespace = null;

            if (!knownTypeResolver.TryResolveType(type, declaredType, null, out typeName, out typeNamespace))

            {

                var dictionary = new XmlDictionary();

                typeName = dictionary.Add(type.FullName);

                typeNamespace = dictionary.Add(type.Assembly.FullName);

            }

            return true;

        }



        /// <summary>
        /// Known types are resolved first. Only if that finds nothing or throws is the assembly named in the
        /// namespace loaded, first by the text before the first comma, then by the whole string. A
        /// type found that way is returned only if it equals Type.GetType for that name and
        /// assembly and is expected there (IsExpected); otherwise null.
        /// </summary>
        public override Type ResolveName(string typeName, string typeNamespace, Type declaredType, DataContractResolver knownTypeResolver)

        {

            try

            {

                if (knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, null) != null)

                {

                    return knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, null);

                }

                throw new SerializationException();

            }

            catch

            {

                Assembly assembly;

                try

                {

                    assembly = Assembly.Load(typeNamespace.Substring(0, typeNamespace.IndexOf(",", StringComparison.OrdinalIgnoreCase)));

                }

                catch

                {

                    try

                    {

                        assembly = Assembly.Load(typeNamespace);

                    }

                    catch

                    {

                        return null;

                    }

                }

                if (assembly != null && assembly.GetType(typeName) == Type.GetType(typeName + ", " + assembly.FullName) && IsExpected(assembly.GetType(typeName), declaredType))

                {

                    return assembly.GetType(typeName);

                }

                return null;

            }

        }



        /// <summary>
        /// A type that the data names (and no known type) is read only where it is expected: of the member's declared
        /// type, which is not object (there any type would do), with no generic arguments but simple values (string,
        /// number, date). The serializer refuses the data for any other named type instead of creating it.
        /// </summary>
        private static bool IsExpected(Type namedType, Type declaredType)

        {

            return namedType != null && declaredType != null && declaredType != typeof(object) && declaredType.IsAssignableFrom(namedType)
                && namedType.GetGenericArguments().All(argument => Type.GetTypeCode(argument) != TypeCode.Object);

        }

    }

}
