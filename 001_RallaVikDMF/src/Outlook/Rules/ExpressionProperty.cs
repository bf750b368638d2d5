/*
 * Names a mail property by display text and property name for use in workflow expressions;
 * equality and hashing depend only on PropertyName.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.Outlook.Rules
{
    [DataContract]
    public class ExpressionProperty : RallaVik.DMF.Extensibility.Outlook.IExpressionProperty
    {
        [DataMember(Order = 0, Name = "DisplayName")]
        public string DisplayName { get; set; }

        [DataMember(Order = 1, Name = "PropertyName")]
        public string PropertyName { get; set; }

        public ExpressionProperty()
        {
        }

        public ExpressionProperty(string display, string prop)
        {
            this.DisplayName = display;
            this.PropertyName = prop;
        }

        /// <summary>
        /// Two properties with PropertyName "Subject" are equal even if their DisplayName differs.
        /// Any object that is not an ExpressionProperty, including null, gives false.
        /// </summary>
        public override bool Equals(object obj)
        {
            try
            {
                var property = obj as ExpressionProperty;
                if (property != null)
                {
                    if (this.PropertyName == property.PropertyName)
                        return true;
                    else
                        return false;
                }
                else
                    return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Uses only PropertyName, matching Equals. A null name hashes to 0 under the default
        /// comparer, and the addition wraps in the default unchecked context.
        /// </summary>
        public override int GetHashCode()
        {
            var hashCode = 487910435;
            hashCode = hashCode + System.Collections.Generic.EqualityComparer<string>.Default.GetHashCode(PropertyName);
            return hashCode;
        }
    }
    
}
