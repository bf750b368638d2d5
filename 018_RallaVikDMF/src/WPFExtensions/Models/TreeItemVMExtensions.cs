using System.Linq;
using System.Reflection;

namespace RallaVik.DMF.WPFExtensions.Models
{
    internal static class TreeItemVMExtensions
    {
        /// <summary>
        /// Shallow copy of every public read-write property the target also has; a property whose
        /// getter or setter throws is skipped.
        /// </summary>
        internal static void ReflectionCopyProperties(this TreeItemVM source, TreeItemVM target)
        {
            foreach (var property in source.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance)
                         .Where(p => p.CanRead && p.GetIndexParameters().Length == 0))
            {
                var targetProperty = target.GetType().GetProperty(property.Name, BindingFlags.Public | BindingFlags.Instance);
                if (targetProperty == null || !targetProperty.CanWrite || targetProperty.SetMethod?.IsPublic != true)
                {
                    continue;
                }

                try
                {
                    targetProperty.SetValue(target, property.GetValue(source));
                }
                catch (TargetInvocationException)
                {
                }
            }
        }
    }
}
