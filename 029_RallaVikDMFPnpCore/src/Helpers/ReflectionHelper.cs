/*
 * Finds members through reflection by name and parameter count. It can find a public constructor
 * of a named type, a public static extension method in an assembly, or a method on a type matched
 * by virtualness and its ToString text. Each method returns the first match in reflection's order,
 * or null.
 */
using RallaVik.Solutions.Provisioning.Shared.Helpers;
using System;
using System.Linq;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.Helpers
{
    internal static class ReflectionHelper
    {
        public static ConstructorInfo GetConstructor(Assembly assembly, string typeName, int parameterCount)
        {
            var type = assembly.GetType(typeName);
            // Only arity is compared, so when two public constructors both take two arguments, the
            // one GetConstructors lists first is returned.
            foreach (var constructor in type.GetConstructors())
            {
                if (constructor.GetParameters().Count() == parameterCount)
                {
                    return constructor;
                }
            }

            return null;
        }
        public static MethodInfo GetExtensionMethod(Assembly assembly, string methodName, int parameterCount)
        {
            // Extension methods are declared only in non-generic, non-nested classes, so other
            // types are skipped, and ExtensionAttribute marks which static methods qualify.
            foreach (var method in from t in assembly.GetTypes()
                                   where !t.IsGenericType && !t.IsNested
                                   from method in t.GetMethods(BindingFlags.Static | BindingFlags.Public)
                                   where method.IsDefined(typeof(System.Runtime.CompilerServices.ExtensionAttribute), false)
                                   where method.Name.Equals(methodName)
                                   select method)
            {
                if (method.GetParameters().Count() == parameterCount)
                {
                    return method;
                }
            }

            return null;
        }
        /// <summary>
        /// GetMethods without flags lists public methods only, and the ToString comparison, in a
        /// form such as "Void Run(Int32)", separates overloads that have the same parameter count.
        /// </summary>
        public static MethodInfo GetMethodBySignature(Type type, string methodName, bool isVirtual, int parameterCount, string methodInfoToString)
        {
            foreach (var method in type.GetMethods().Where(method => method.Name.Equals(methodName))
                .Where(method => method.IsVirtual == isVirtual))
            {
                if (method.GetParameters().Count() == parameterCount && method.ToString().Equals(methodInfoToString))
                {
                    return method;
                }
            }
            return null;
        }
    }
}
