/*
 * Keeps a list of outgoing mail rules, turns it into a Windows Workflow RuleSet named MailRules,
 * and reads or writes the list as XML. DeserializeWorkflowRules picks a reader by looking for a
 * root marker in the text. The two legacy formats are read with Serializer and then converted by
 * UpgradeRules. Any other text goes through DataContract deserialization. If any of these throws,
 * the XML is walked by hand after ParseWithoutNamespaces has reduced the element names. The two
 * matching methods pass a built RuleSet and a mail item to MailUtility.GetUrlFromRuleset and
 * return what it finds.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules.Utility;

namespace RallaVik.DMF.Outlook.Rules
{
    /// <summary>
    /// KnownType lets DataContractSerializer accept OutgoingWorkflowRule objects inside the
    /// interface-typed Rules list, which it could not otherwise map to a concrete class.
    /// </summary>
    [DataContract]
    [KnownType(typeof(OutgoingWorkflowRule))]
    public class OutgoingWorkflowRules : IWorkflowRules, INotifyPropertyChanged
    {
        /// <summary>
        /// Set to an empty list by the constructor. Callers must not assign null through Rules,
        /// because both RuleSet builders enumerate this list directly.
        /// </summary>
        private IList<IWorkflowRule> _rules;
        
        [DataMember]
        public IList<IWorkflowRule> Rules
        {
            get { return _rules; }
            // Replacing the whole list raises PropertyChanged, but adding or removing items in the
            // existing list does not.
            set
            {
                _rules = value;
                NotifyPropertyChanged("Rules");
            }
        }

        #region Helper Functions and Methods
        /// <summary>
        /// Adds every rule in list order, whether or not it is enabled. An exception from any
        /// rule's GetWorkflowRule leaves the method, so no partial RuleSet is returned.
        /// </summary>
        public System.Workflow.Activities.Rules.RuleSet GetWorkflowRulesetIncludingDisabled()
        {
            System.Workflow.Activities.Rules.RuleSet output = new System.Workflow.Activities.Rules.RuleSet("MailRules");
            foreach (IWorkflowRule workflowRule in this.Rules)
            {
                output.Rules.Add(workflowRule.GetWorkflowRule());
            }
            return output;
        }

        /// <summary>
        /// Builds only the enabled rules. A rule whose RuleEnabled or GetWorkflowRule throws is
        /// silently left out, and the remaining rules are still added, so one bad rule does not
        /// block the others.
        /// </summary>
        public System.Workflow.Activities.Rules.RuleSet GetWorkflowRuleset()
        {
            System.Workflow.Activities.Rules.RuleSet output = new System.Workflow.Activities.Rules.RuleSet("MailRules");
            foreach (IWorkflowRule workflowRule in this.Rules)
            {
                try
                {
                    if (workflowRule.RuleEnabled)
                    {
                        output.Rules.Add(workflowRule.GetWorkflowRule());
                    }
                }
                catch
                {
                }
            }
            return output;
        }

        /// <summary>
        /// Gives Rules an empty list so a new instance can be filled at once.
        /// DataContractSerializer does not run constructors, so a deserialized instance gets its
        /// list only from the XML.
        /// </summary>
        public OutgoingWorkflowRules()
        {
            _rules = new List<IWorkflowRule>();
        }
        #endregion

        #region INotifyPropertyChanged

        /// <summary>
        /// Keeps the handler list out of field-based serialization. DataContract serialization
        /// writes only members marked DataMember in any case.
        /// </summary>
        [field: NonSerialized]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public delegate void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e);

        /// <summary>
        /// Raises PropertyChanged with the given name when there are subscribers, and does nothing
        /// otherwise.
        /// </summary>
        public void NotifyPropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion

        #region Serialization and De-Serialization Methods
        /// <summary>
        /// The marker checks are plain substring tests on the whole text, tried in order, so text
        /// containing both markers is read as SaveOnSendRules. Any exception in the try block,
        /// including a failed cast of the DataContract result, sends the text to the manual parser.
        /// Exceptions thrown by that parser are not caught.
        /// </summary>
        public IWorkflowRules DeserializeWorkflowRules(String xmlString)
        {
            IWorkflowRules output;
            try
            {
                if (xmlString.Contains("<SaveOnSendRules"))
                {
                    SaveOnSendRules oldRules = (SaveOnSendRules) Serializer.DeSerializeXml(xmlString, typeof (SaveOnSendRules));
                    // UpgradeRules gets the parsed object in the parameter that matches its format
                    // and null in the other.
                    output = this.UpgradeRules(null, oldRules);
                }
                else if (xmlString.Contains("<DMFWorkflowRules"))
                {
                    DMFWorkflowRules oldRules = (DMFWorkflowRules)Serializer.DeSerializeXml(xmlString, typeof(DMFWorkflowRules));
                    output = this.UpgradeRules(oldRules, null);
                }
                else
                {
                    //WCF Deserialization
                    var rules = new[]{ typeof(OutgoingWorkflowRules), typeof(IList<OutgoingWorkflowRule>), typeof(OutgoingWorkflowRule), typeof(IList<WorkflowExpression>), typeof(WorkflowExpression), typeof(ExpressionProperty)};
                    // The known-type list lets the serializer resolve the interface-typed lists
                    // and their items to these concrete classes.
                    output = (OutgoingWorkflowRules)Serializer.DataContractDeSerialize(xmlString, typeof(OutgoingWorkflowRules), rules);
                }
            }
            catch
            {
                // Fallback path: rules are rebuilt by element name from the renamed XML. Every
                // element read through Element(...).Value must exist, and each expression needs a
                // MailProperty descendant. Otherwise the missing element throws and the whole call
                // fails.
                OutgoingWorkflowRules parsedRules = new OutgoingWorkflowRules();
                // Finds OutgoingWorkflowRule elements at any depth. After ParseWithoutNamespaces
                // this includes anyType list items whose type attribute names
                // OutgoingWorkflowRule.
                ParseWithoutNamespaces(xmlString).Descendants("OutgoingWorkflowRule").ToList().ForEach(ruleElement =>
                {
                    List<IWorkflowExpression> expressions = new List<IWorkflowExpression>();
                    // Collects only the WorkflowExpression elements under the current rule
                    // element, in document order.
                    ruleElement.Descendants("WorkflowExpression").ToList().ForEach(expressionElement =>
                    {
                        // The booleans go through Convert.ToBoolean, so the text must be 'true' or
                        // 'false' in any casing. KeywordMatchType is parsed case-insensitively, so
                        // 'any' and 'Any' both give RuleMatchType.Any.
                        WorkflowExpression expression = new WorkflowExpression
                        {
                            MatchEntireWord = Convert.ToBoolean(expressionElement.Element("MatchEntireWord").Value),
                            CaseSensitive = Convert.ToBoolean(expressionElement.Element("CaseSensitive").Value),
                            KeywordMatchType = (RuleMatchType)Enum.Parse(typeof(RuleMatchType), expressionElement.Element("KeywordMatchType").Value, true),
                            Keywords = expressionElement.Element("Keywords").Value,
                            MailProperty = new ExpressionProperty(
                                expressionElement.Descendants("MailProperty").First().Element("DisplayName").Value,
                                expressionElement.Descendants("MailProperty").First().Element("PropertyName").Value)
                        };
                        expressions.Add(expression);
                    });

                    // RuleEnabled, Name, SaveWebAppPath, SavePath and Scope are read as text.
                    // AllowInsertingTag and SavePathProperty are not read on this path.
                    OutgoingWorkflowRule currentRule = new OutgoingWorkflowRule
                    {
                        Expressions = expressions,
                        RuleEnabled = Convert.ToBoolean(ruleElement.Element("RuleEnabled").Value),
                        Name = ruleElement.Element("Name").Value,
                        SaveWebAppPath = ruleElement.Element("SaveWebAppPath").Value,
                        SavePath = ruleElement.Element("SavePath").Value,
                        Scope = ruleElement.Element("Scope").Value
                    };
                    parsedRules.Rules.Add(currentRule);
                });
                output = parsedRules;
            }

            return output;
        }

        /// <summary>
        /// Parses the XML with element names reduced to their local names. Interface-typed list
        /// items are named after the type given in their type attribute.
        /// </summary>
        internal static XDocument ParseWithoutNamespaces(string xmlString)
        {
            // The descendants are copied with ToList before any element is renamed, so renaming
            // never runs inside the live Descendants enumeration.
            XDocument document = XDocument.Parse(xmlString);
            foreach (XElement element in document.Descendants().ToList())
            {
                // The type attribute is matched by local name only, so its namespace prefix does
                // not matter. For example, anyType with type 'a:WorkflowExpression' becomes
                // WorkflowExpression. A value with no colon is used whole, because IndexOf returns
                // -1 and Substring then starts at 0.
                XAttribute typeAttribute = element.Attributes().FirstOrDefault(a => a.Name.LocalName == "type");
                element.Name = (element.Name.LocalName == "anyType" && typeAttribute != null)
                    ? typeAttribute.Value.Substring(typeAttribute.Value.IndexOf(':') + 1)
                    : element.Name.LocalName;
            }
            return document;
        }

        /// <summary>
        /// Writes the given rules with Serializer.DataContractSerialize, passing the rule,
        /// expression and property classes and their list types as known types.
        /// </summary>
        public string SerializeWorkflowRulesToString(IWorkflowRules rules)
        {
            var dcRules = new[] { typeof(IList<OutgoingWorkflowRule>), typeof(OutgoingWorkflowRule), typeof(IList<WorkflowExpression>), typeof(WorkflowExpression), typeof(ExpressionProperty) };
            return Serializer.DataContractSerialize(rules, dcRules);
        }

        /// <summary>
        /// Converts one legacy rule set into a new OutgoingWorkflowRules. If SaveOnSendRules is
        /// given, only it is used and the DMF argument is ignored. If both arguments are null, an
        /// empty set is returned.
        /// </summary>
        private IWorkflowRules UpgradeRules(DMFWorkflowRules oldDMFWorkflowRules, SaveOnSendRules oldSaveOnSendRules)
        {
            IWorkflowRules output = new OutgoingWorkflowRules();
            if (oldSaveOnSendRules != null)
            {
                foreach (SaveOnSendRule oldSaveOnSendRule in oldSaveOnSendRules.Rules)
                {
                    IWorkflowRule currentRule;
                    // An address rule with an empty AddressProperty becomes four rules, one per
                    // recipient field, and one with a set AddressProperty becomes a single rule.
                    // Any other Type becomes a Subject rule and a Body rule. For example, an
                    // address rule 'Clients' with no AddressProperty yields 'Clients -
                    // ToSMTPAddresses', 'Clients - FromSMTPAddresses', 'Clients - CCSMTPAddresses'
                    // and 'Clients - BCCSMTPAddresses'.
                    if (oldSaveOnSendRule.Type == RuleType.Address)
                    {
                        if (string.IsNullOrEmpty(oldSaveOnSendRule.AddressProperty))
                        {
                            //Add Rule for To
                            currentRule = new OutgoingWorkflowRule(oldSaveOnSendRule.Name + " - ToSMTPAddresses", oldSaveOnSendRule.SavePath, PathUtility.GetPathAuthority(oldSaveOnSendRule.SavePath));
                            // Each generated rule is built from the old SavePath, with the
                            // GetPathAuthority result for that path as the third constructor
                            // argument. Scope is not set on this path.
                            IWorkflowExpression toExp = new WorkflowExpression();
                            toExp.MailProperty = new ExpressionProperty("To", "ToSMTPAddresses");
                            toExp.KeywordMatchType = RuleMatchType.Any;
                            toExp.CaseSensitive = false;
                            toExp.Keywords = oldSaveOnSendRule.Match.Replace(';', ' ');
                            currentRule.Expressions.Add(toExp);
                            output.Rules.Add(currentRule);

                            //Add Rule for From
                            currentRule = new OutgoingWorkflowRule(oldSaveOnSendRule.Name + " - FromSMTPAddresses", oldSaveOnSendRule.SavePath, PathUtility.GetPathAuthority(oldSaveOnSendRule.SavePath));
                            IWorkflowExpression fromExp = new WorkflowExpression();
                            fromExp.MailProperty = new ExpressionProperty("From", "FromSMTPAddresses");
                            fromExp.KeywordMatchType = RuleMatchType.Any;
                            fromExp.CaseSensitive = false;
                            fromExp.Keywords = oldSaveOnSendRule.Match.Replace(';', ' ');
                            currentRule.Expressions.Add(fromExp);
                            output.Rules.Add(currentRule);

                            //Add Rule for CC
                            currentRule = new OutgoingWorkflowRule(oldSaveOnSendRule.Name + " - CCSMTPAddresses", oldSaveOnSendRule.SavePath, PathUtility.GetPathAuthority(oldSaveOnSendRule.SavePath));
                            IWorkflowExpression ccExp = new WorkflowExpression();
                            ccExp.MailProperty = new ExpressionProperty("CC", "CCSMTPAddresses");
                            ccExp.KeywordMatchType = RuleMatchType.Any;
                            ccExp.CaseSensitive = false;
                            ccExp.Keywords = oldSaveOnSendRule.Match.Replace(';', ' ');
                            currentRule.Expressions.Add(ccExp);
                            output.Rules.Add(currentRule);

                            //Add Rule for BCC
                            currentRule = new OutgoingWorkflowRule(oldSaveOnSendRule.Name + " - BCCSMTPAddresses", oldSaveOnSendRule.SavePath, PathUtility.GetPathAuthority(oldSaveOnSendRule.SavePath));
                            IWorkflowExpression bccExp = new WorkflowExpression();
                            bccExp.MailProperty = new ExpressionProperty("BCC", "BCCSMTPAddresses");
                            bccExp.KeywordMatchType = RuleMatchType.Any;
                            bccExp.CaseSensitive = false;
                            bccExp.Keywords = oldSaveOnSendRule.Match.Replace(';', ' ');
                            currentRule.Expressions.Add(bccExp);
                            output.Rules.Add(currentRule);
                        }
                        else
                        {
                            currentRule = new OutgoingWorkflowRule(oldSaveOnSendRule.Name, oldSaveOnSendRule.SavePath, PathUtility.GetPathAuthority(oldSaveOnSendRule.SavePath));
                            IWorkflowExpression exp = new WorkflowExpression();
                            // An AddressProperty other than To, From, CC or BCC leaves
                            // MailProperty at whatever a new WorkflowExpression holds.
                            if (oldSaveOnSendRule.AddressProperty == "To")
                            {
                                exp.MailProperty = new ExpressionProperty("To", "ToSMTPAddresses");
                            }
                            else if (oldSaveOnSendRule.AddressProperty == "From")
                            {
                                exp.MailProperty = new ExpressionProperty("From", "FromSMTPAddresses");
                            }
                            else if (oldSaveOnSendRule.AddressProperty == "CC")
                            {
                                exp.MailProperty = new ExpressionProperty("CC", "CCSMTPAddresses");
                            }
                            else if (oldSaveOnSendRule.AddressProperty == "BCC")
                            {
                                exp.MailProperty = new ExpressionProperty("BCC", "BCCSMTPAddresses");
                            }
                            exp.KeywordMatchType = RuleMatchType.Any;
                            exp.CaseSensitive = false;
                            exp.Keywords = oldSaveOnSendRule.Match.Replace(';', ' ');
                            currentRule.Expressions.Add(exp);
                            output.Rules.Add(currentRule);
                        }
                    }
                    else
                    {
                        // Subject and Body are checked with the same keywords as two separate
                        // rules, so a keyword in either field satisfies one of them.
                        currentRule = new OutgoingWorkflowRule(oldSaveOnSendRule.Name + " - Subject", oldSaveOnSendRule.SavePath, PathUtility.GetPathAuthority(oldSaveOnSendRule.SavePath));
                        IWorkflowExpression subExp = new WorkflowExpression();
                        subExp.MailProperty = new ExpressionProperty("Subject", "Subject");
                        subExp.KeywordMatchType = RuleMatchType.Any;
                        subExp.CaseSensitive = false;
                        subExp.Keywords = oldSaveOnSendRule.Match.Replace(';', ' ');
                        currentRule.Expressions.Add(subExp);
                        output.Rules.Add(currentRule);

                        currentRule = new OutgoingWorkflowRule(oldSaveOnSendRule.Name + " - Body", oldSaveOnSendRule.SavePath, PathUtility.GetPathAuthority(oldSaveOnSendRule.SavePath));
                        IWorkflowExpression bodyExp = new WorkflowExpression();
                        bodyExp.MailProperty = new ExpressionProperty("Message Body", "Body");
                        bodyExp.KeywordMatchType = RuleMatchType.Any;
                        bodyExp.CaseSensitive = false;
                        bodyExp.Keywords = oldSaveOnSendRule.Match.Replace(';', ' ');
                        currentRule.Expressions.Add(bodyExp);
                        output.Rules.Add(currentRule);
                    }
                }

                return output;
            }

            if (oldDMFWorkflowRules != null)
            {
                foreach (DMFWorkflowRule oldDMFWorkflowRule in oldDMFWorkflowRules.Rules)
                {
                    // DMF rules map one to one, keeping the name, enabled flag and both paths.
                    // Scope is set to the text of RuleScope.Outgoing.
                    IWorkflowRule currentRule = new OutgoingWorkflowRule();
                    currentRule.Name = oldDMFWorkflowRule.Name;
                    currentRule.RuleEnabled = oldDMFWorkflowRule.RuleEnabled;
                    currentRule.SavePath = oldDMFWorkflowRule.SavePath;
                    currentRule.SaveWebAppPath = oldDMFWorkflowRule.SaveWebAppPath;
                    currentRule.Scope = RuleScope.Outgoing.ToString();
                    // A new list is assigned before expressions are added, because WorkflowRule's
                    // parameterless constructor leaves Expressions null.
                    currentRule.Expressions = new List<IWorkflowExpression>();
                    foreach (DMFWorkflowExpression oldWorkflowExpression in oldDMFWorkflowRule.Expressions)
                    {
                        IWorkflowExpression currentExpression = new WorkflowExpression();
                        currentExpression.CaseSensitive = oldWorkflowExpression.CaseSensitive;
                        currentExpression.Keywords = oldWorkflowExpression.Keywords;
                        currentExpression.MailProperty = new ExpressionProperty(oldWorkflowExpression.MailProperty.DisplayName, oldWorkflowExpression.MailProperty.PropertyName);
                        // MatchType All, Any and None map by name. Any other value leaves
                        // KeywordMatchType unset.
                        if (oldWorkflowExpression.KeywordMatchType == MatchType.All)
                        {
                            currentExpression.KeywordMatchType = RuleMatchType.All;
                        }
                        else if (oldWorkflowExpression.KeywordMatchType == MatchType.Any)
                        {
                            currentExpression.KeywordMatchType = RuleMatchType.Any;
                        }
                        else if (oldWorkflowExpression.KeywordMatchType == MatchType.None)
                        {
                            currentExpression.KeywordMatchType = RuleMatchType.None;
                        }

                        currentRule.Expressions.Add(currentExpression);
                    }
                    output.Rules.Add(currentRule);
                }
                return output;
            }
            return output;
        }
        #endregion
        
        #region Interface Methods
        /// <summary>
        /// Returns whatever MailUtility.GetUrlFromRuleset gives for the RuleSet and mail item. The
        /// scope argument is not read here.
        /// </summary>
        public IMatchedRule GetMatchedRuleLocation(System.Workflow.Activities.Rules.RuleSet rs, IMailItem mailItem, RuleScope scope)
        {
            return MailUtility.GetUrlFromRuleset(rs, mailItem);
        }

        /// <summary>
        /// Always returns a one-item list holding the single GetUrlFromRuleset result. Neither
        /// scope nor stopRuleEvaluationAfterFirstMatch is read here.
        /// </summary>
        public IList<IMatchedRule> GetMatchedRuleLocations(System.Workflow.Activities.Rules.RuleSet rs, IMailItem mailItem, RuleScope scope, bool stopRuleEvaluationAfterFirstMatch = true)
        {
            return new List<IMatchedRule>() {MailUtility.GetUrlFromRuleset(rs, mailItem)};
        }
        #endregion

    }
}
