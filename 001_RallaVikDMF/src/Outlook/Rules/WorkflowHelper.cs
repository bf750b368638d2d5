/*
 * Builds the CodeDom comparisons and AND/OR joins used in workflow rule conditions, and reads and
 * writes RuleSet objects as workflow markup XML. The private builders produce either
 * this.<property>.IndexOf(keyword, comparison) or Regex.IsMatch(this.<property>, pattern,
 * options), and tag each node's UserData with the property, method and keyword. The public Create
 * methods compare those results with a constant to give a boolean test.
 */
using System;
using System.CodeDom;
using System.Workflow.Activities.Rules;
using System.Workflow.ComponentModel.Serialization;
using System.Xml;

namespace RallaVik.DMF.Outlook.Rules
{
    public static class WorkflowHelper
    {
        /// <summary>
        /// Reads workflow markup with XmlResolver set to null, so external references in the XML
        /// are not resolved. If the root object is not a RuleSet, the as cast returns null.
        /// </summary>
        public static RuleSet DeserializeRuleSet(string ruleSetXmlDefinition)
        {
            WorkflowMarkupSerializer serializer = new WorkflowMarkupSerializer();

            using (XmlReader reader = new XmlTextReader(new System.IO.StringReader(ruleSetXmlDefinition)) { XmlResolver = null })
            {
                //return deserialized Rule Set                
                return serializer.Deserialize(reader) as RuleSet;
            }
        }

        /// <summary>
        /// Case sensitivity chooses Ordinal or OrdinalIgnoreCase, passed to IndexOf as a constant
        /// argument. The UserData entries travel with the CodeDom node without changing what the
        /// expression evaluates.
        /// </summary>
        private static CodeExpression CreateIndexOfExpression(string property, string keyword, bool isCaseSensitive)
        {
            var propertyReference = new CodePropertyReferenceExpression(new CodeThisReferenceExpression(), property);
            var comparison = isCaseSensitive ? System.StringComparison.Ordinal : System.StringComparison.OrdinalIgnoreCase;
            var inContains = new CodeMethodInvokeExpression(propertyReference, "IndexOf", new CodePrimitiveExpression(keyword), new CodePrimitiveExpression(comparison));
            
            inContains.UserData.Add("Property", property);
            inContains.UserData.Add("Method", "IndexOf");
            inContains.UserData.Add("Keyword", keyword);

            return inContains;
        }

        /// <summary>
        /// The pattern wraps the keyword in \b word boundaries: keyword "due" gives \bdue\b, which
        /// matches "payment due today" but not "overdue". IgnoreCase is added only when the test is
        /// not case sensitive.
        /// </summary>
        private static CodeExpression CreateMatchesEntireWordExpression(string property, string keyword, bool isCaseSensitive)
        {
            var propertyReference = new CodePropertyReferenceExpression(new CodeThisReferenceExpression(), property);
            var regexOptions = isCaseSensitive ? System.Text.RegularExpressions.RegexOptions.None : System.Text.RegularExpressions.RegexOptions.IgnoreCase;
            var match = new CodeMethodInvokeExpression(new CodeTypeReferenceExpression(typeof(System.Text.RegularExpressions.Regex)), "IsMatch", propertyReference,
                                                    new CodePrimitiveExpression(@"\b" + keyword + @"\b"), new CodePrimitiveExpression(regexOptions));
            
            match.UserData.Add("Property", property);
            match.UserData.Add("Method", "IsMatch");
            match.UserData.Add("Keyword", keyword);

            return match;
        }

        /// <summary>
        /// Whole-word test that holds when IsMatch is true; the DoesNotMatch version below compares
        /// with false instead.
        /// </summary>
        public static CodeExpression CreateMailPropertyMatchesExactCaseExpression(string property, string keyword, bool isCaseSensitive)
        {
            return new CodeBinaryOperatorExpression(CreateMatchesEntireWordExpression(property, keyword, isCaseSensitive), CodeBinaryOperatorType.ValueEquality, new CodePrimitiveExpression(true));                        
        }

        public static CodeExpression CreateMailPropertyDoesNotMatchExactCaseExpression(string property, string keyword, bool isCaseSensitive)
        {
            return new CodeBinaryOperatorExpression(CreateMatchesEntireWordExpression(property, keyword, isCaseSensitive), CodeBinaryOperatorType.ValueEquality, new CodePrimitiveExpression(false));
        }

        /// <summary>
        /// Substring test: an IndexOf greater than -1 means found. For "Invoice due" and keyword
        /// "invoice" without case sensitivity, IndexOf is 0, so the test holds. The NotContains
        /// version holds only when IndexOf equals -1.
        /// </summary>
        public static CodeExpression CreateMailPropertyContainsCaseExpression(string property, string keyword, bool isCaseSensitive)
        {            
            return new CodeBinaryOperatorExpression(CreateIndexOfExpression(property, keyword, isCaseSensitive), CodeBinaryOperatorType.GreaterThan, new CodePrimitiveExpression(-1));
        }

        public static CodeExpression CreateMailPropertyNotContainsCaseExpression(string property, string keyword, bool isCaseSensitive)
        {            
            return new CodeBinaryOperatorExpression(CreateIndexOfExpression(property, keyword, isCaseSensitive), CodeBinaryOperatorType.ValueEquality, new CodePrimitiveExpression(-1));
        }

        /// <summary>
        /// True when Object.Equals(this.&lt;property&gt;, null) is false, that is, when the value is not
        /// null.
        /// </summary>
        public static CodeExpression CreateMailPropertyEqualsNullExpression(string property)
        {
            return new CodeBinaryOperatorExpression(new CodeMethodInvokeExpression(new CodeTypeReferenceExpression(typeof(object)), "Equals", new CodePropertyReferenceExpression(new CodeThisReferenceExpression(), property), new CodePrimitiveExpression(null)), CodeBinaryOperatorType.ValueEquality, new CodePrimitiveExpression(false));
        }

        public static CodeExpression CreateAndExpression(CodeExpression left, CodeExpression right)          
        {            
            return new CodeBinaryOperatorExpression(left, CodeBinaryOperatorType.BooleanAnd, right);
        }

        public static CodeExpression CreateOrExpression(CodeExpression left, CodeExpression right)
        {
            return new CodeBinaryOperatorExpression(left, CodeBinaryOperatorType.BooleanOr, right);
        }

        /// <summary>
        /// All and None both join with AND, because for None the parts are already negative tests.
        /// Any joins with OR, and any other enum value also falls back to OR.
        /// </summary>
        public static CodeExpression JoinExpressions(CodeExpression left, CodeExpression right, RallaVik.DMF.Extensibility.Outlook.RuleMatchType typeOfMatch)
        {

            switch (typeOfMatch)
            {
                case RallaVik.DMF.Extensibility.Outlook.RuleMatchType.All:
                case RallaVik.DMF.Extensibility.Outlook.RuleMatchType.None:
                    return CreateAndExpression(left, right);

                case RallaVik.DMF.Extensibility.Outlook.RuleMatchType.Any:
                    return CreateOrExpression(left, right);

                default:
                    return CreateOrExpression(left, right);
            }
        }

        /// <summary>
        /// A null ruleSet returns an empty string. The writers are flushed before closing so all
        /// XML reaches the StringBuilder before ToString. If Serialize throws, the exception is
        /// caught and whatever text was written so far is returned, which may be empty.
        /// </summary>
        public static string SerializeRuleSet(RuleSet ruleSet)
        {
            var ruleSetBuilder = new System.Text.StringBuilder();
            WorkflowMarkupSerializer serializer = new WorkflowMarkupSerializer();

            if (ruleSet != null)
            {
                try
                {
                    using (System.IO.StringWriter stringWriter = new System.IO.StringWriter(ruleSetBuilder, System.Globalization.CultureInfo.InvariantCulture))
                    {
                        using (XmlTextWriter xmlWriter = new System.Xml.XmlTextWriter(stringWriter))
                        {
                            serializer.Serialize(xmlWriter, ruleSet);

                            xmlWriter.Flush();
                            xmlWriter.Close();
                            
                            stringWriter.Flush();
                            stringWriter.Close();
                        }
                    }
                }
                catch (Exception)
                {
                }
            }


            return ruleSetBuilder.ToString();
        }
    }
}
