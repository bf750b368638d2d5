/*
 * Holds a component's Field elements as raw XML nodes and builds field XML text from them.
 * ToXmlPruneExistingAndClea_NewCalculatedFields outputs the non-calculated fields. It also outputs
 * a stub for each calculated field not already listed as existing, keeping the field's attributes
 * but with an empty-string formula. ToXmlGetCalculatedFields outputs the full calculated fields.
 * Both match fields by id hash code against a supplied list of definitions, unless the package
 * context is in repair mode.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component")]
    public class ComponentSiteColumns : ComponentPnpBase<SiteColumn>
    {
        /// <summary>
        /// Passed as the namespace flag when each Field node is deserialised into a SiteColumn.
        /// </summary>
        [XmlIgnore]
        public override bool IncludeNamespace { get; set; } = false;
        [XmlAnyElement(Name = "Field")]
        public override XmlNode[] XmlNodes { get; set; }

        /// <summary>
        /// Unlike the base version, the node markup is appended as is, with no namespace text
        /// removed.
        /// </summary>
        public override string ToXml()
        {
            var builder = new StringBuilder();
            foreach (var item in this.XmlNodes)
            {
                builder.Append(item.OuterXml);
            }
            return builder.ToString();
        }

        /// <summary>
        /// Any failure, including a duplicate key in the existing-column dictionary, is rethrown by
        /// the catch block below as a ProvisioningException.
        /// </summary>
        public string ToXmlPruneExistingAndClea_NewCalculatedFields(List<CsomCalculatedField> existingCalculatedSiteColumns, PackageContext context, List<SiteColumn> filteredSiteColumnDefinitions)
        {
            try
            {
                var filteredSiteColumnDefinitionsHashCode = filteredSiteColumnDefinitions.Select(siteColumnDefinition => siteColumnDefinition.IdMinusBracesHashCode());
                // Existing columns are keyed by IdStringValueHashCode and looked up with a
                // definition's IdMinusBracesHashCode, so the two hashes must be taken from the
                // same id form.
                var existingCalculatedSiteColumnsHashCodeDict = existingCalculatedSiteColumns.ToDictionary(sc => sc.IdStringValueHashCode, sc => sc);
                var builder = new StringBuilder();
                foreach (XmlNode calculatedSiteColumnXmlNode in this.XmlNodes)
                {
                    // The cheap text test can also match attributes such as a result type, so the
                    // deserialised check below rejects nodes whose field itself is not calculated.
                    if (IsCalculated(calculatedSiteColumnXmlNode))
                    {
                        var calculatedSiteColumnDetails = DeserialisationHelper.DeserialiseXmlNode<SiteColumn>(calculatedSiteColumnXmlNode, IncludeNamespace, true);
                        if (!calculatedSiteColumnDetails.IsCalculated())
                        {
                            throw new ProvisioningException($"Site column with id of '{calculatedSiteColumnDetails.ID}' is not a calculated column");
                        }
                        // Calculated fields that already exist produce no output at all.
                        if (!existingCalculatedSiteColumnsHashCodeDict.ContainsKey(calculatedSiteColumnDetails.IdMinusBracesHashCode()))
                        {
                            var newSiteColumnNode = calculatedSiteColumnXmlNode.CloneNode(true);

                            // The field must have exactly one child, and that child must be named
                            // Formula. A Formula plus a FieldRefs child gives a count of 2 and is
                            // rejected.
                            if (newSiteColumnNode.ChildNodes == null || newSiteColumnNode.ChildNodes.Count !=1 
                                || !IsFormula(newSiteColumnNode.ChildNodes[0]))
                            {
                                throw new ProvisioningException($"Calculated Site Column is missing the formula node for site column '{calculatedSiteColumnXmlNode.OuterXml}' or the formula includes a FieldRefs node.");
                            }

                            var formulaSiteColumnNode = newSiteColumnNode.ChildNodes[0];
                            // For example, <Formula>=[A]+[B]</Formula> becomes
                            // <Formula>=""</Formula>.
                            formulaSiteColumnNode.InnerText = "=\"\"";

                            // A shallow clone keeps the element and its attributes but no
                            // children. The emptied formula is moved into it from the deep clone,
                            // so the stub carries only that one child.
                            var calcedSiteColumnDummyNode = calculatedSiteColumnXmlNode.CloneNode(false);
                            calcedSiteColumnDummyNode.AppendChild(formulaSiteColumnNode);
                            builder.Append(calcedSiteColumnDummyNode.OuterXml);
                        }
                        // Calculated nodes never reach the filtering below, whether or not a stub
                        // was written.
                        continue;
                    }
                    // Outside repair mode, a non-calculated field is kept only if its id hash is
                    // among the filtered definitions. In repair mode, every such field is kept.
                    if (!context.IsRepair)
                    {
                        SiteColumn siteColDefinition = DeserialisationHelper.DeserialiseXmlNode<SiteColumn>(calculatedSiteColumnXmlNode, IncludeNamespace, true);
                        if (filteredSiteColumnDefinitionsHashCode.Contains(siteColDefinition.IdMinusBracesHashCode()))
                        {
                            builder.Append(calculatedSiteColumnXmlNode.OuterXml);
                        }
                    }
                    else
                    {
                        builder.Append(calculatedSiteColumnXmlNode.OuterXml);
                    }
                }
                return builder.ToString();
            }
            catch (Exception ex)
            {
                // The message becomes, for example, "ComponentSiteColumns.ToXmlGetCalculatedFields
                // failed. " followed by the inner message. Only the inner message text is carried
                // over.
                MethodBase m = MethodInfo.GetCurrentMethod();
                throw new ProvisioningException($"{nameof(ComponentSiteColumns)}.{m.Name} failed. {ex.Message}");
            }
        }
        /// <summary>
        /// Outputs the full markup of calculated fields only and skips every other field. A null
        /// context is treated the same as repair mode, so all calculated fields are then returned.
        /// </summary>
        public string ToXmlGetCalculatedFields(List<SiteColumn> filteredSiteColumnDefinitions, PackageContext context)
        {
            try
            {
                var filteredSiteColumnDefinitionsHashCode = filteredSiteColumnDefinitions.Select(siteColumnDefinition => siteColumnDefinition.IdMinusBracesHashCode());
                var builder = new StringBuilder();
                foreach (XmlNode calculatedSiteColumnXmlNode in this.XmlNodes)
                {
                    if (IsCalculated(calculatedSiteColumnXmlNode))
                    {
                        var calculatedSiteColumnDetails = DeserialisationHelper.DeserialiseXmlNode<SiteColumn>(calculatedSiteColumnXmlNode, IncludeNamespace, true);
                        if (!calculatedSiteColumnDetails.IsCalculated())
                        {
                            throw new ProvisioningException($"Site column with id of '{calculatedSiteColumnDetails.ID}' is not a calculated column");
                        }
                        if (null != context && !context.IsRepair)
                        {
                            if (filteredSiteColumnDefinitionsHashCode.Contains(calculatedSiteColumnDetails.IdMinusBracesHashCode()))
                            {
                                builder.Append(calculatedSiteColumnXmlNode.OuterXml);
                            }
                        }
                        else
                        {
                            builder.Append(calculatedSiteColumnXmlNode.OuterXml);
                        }
                    }
                }
                return builder.ToString();
            }
            catch (Exception ex)
            {
                MethodBase m = MethodInfo.GetCurrentMethod();
                throw new ProvisioningException($"{nameof(ComponentSiteColumns)}.{m.Name} failed. {ex.Message}");
            }
        }

        private bool IsCalculated(XmlNode xmlNode)
        {
            // Upper-cases the whole outer XML, children included, and looks for TYPE="CALCULATED"
            // in double quotes anywhere in it.
            return xmlNode.OuterXml.ToUpper().Contains("TYPE=\"" + "Calculated".ToUpper() + "\"");
        }
        /// <summary>
        /// The name is compared ordinal and case-insensitive, so formula or FORMULA also pass.
        /// </summary>
        private bool IsFormula(XmlNode xmlNode)
        {
            return xmlNode.Name.Equals("Formula", StringComparison.OrdinalIgnoreCase);
        }
    }
}
