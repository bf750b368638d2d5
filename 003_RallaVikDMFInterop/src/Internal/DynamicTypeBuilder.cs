using System;
using System.Reflection;
using System.Reflection.Emit;

namespace RallaVik.DMF.Interop.Internal
{
    /// <summary>
    /// Defines classes at run time (the web service shim's proxy types) in one dynamic module of this process.
    /// </summary>
    internal static class DynamicTypeBuilder
    {
        private static readonly Lazy<ModuleBuilder> s_module = new Lazy<ModuleBuilder>(() =>
            AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName("RallaVik.DMF.Interop.DynamicTypes"), AssemblyBuilderAccess.Run)
                .DefineDynamicModule("RallaVik.DMF.Interop.DynamicTypes"));

        internal static TypeBuilder CreatePublicClass(string name, Type baseType)
        {
            lock (s_module)
            {
                return s_module.Value.DefineType(name, TypeAttributes.Public | TypeAttributes.Class, baseType);
            }
        }
    }
}
