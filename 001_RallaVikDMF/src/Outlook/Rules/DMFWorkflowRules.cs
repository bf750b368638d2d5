/*
 * Holds lists of mail workflow rules, turns them into a Windows Workflow RuleSet named
 * "MailRules", and reads and writes the stored rule XML. DMFWorkflowRules, marked Obsolete, is a
 * list of DMFWorkflowRule items, while IncomingWorkflowRules is the data-contract form holding
 * IWorkflowRule items. DeserializeWorkflowRules takes one of three paths. XML with a
 * DMFWorkflowRules tag is read as that type and copied by UpgradeRules. Other XML goes through
 * data-contract deserialization. If either of these throws, the XML is walked element by element
 * instead. SerializeWorkflowRulesToString writes the data-contract form back out, and the
 * matched-rule methods pass a RuleSet and mail item on to MailUtility.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Workflow.Activities.Rules;

namespace RallaVik.DMF.Outlook.Rules
{
    /// <summary>
    /// UpgradeRules reads XML with a DMFWorkflowRules root into this type through
    /// Serializer.DeSerializeXml, then copies each rule into IncomingWorkflowRule objects.
    /// </summary>
    [System.Serializable]
    [System.Obsolete]
    public class DMFWorkflowRules : System.ComponentModel.INotifyPropertyChanged
    {
        private System.Collections.Generic.List<DMFWorkflowRule> _rules;

        public DMFWorkflowRules()
        {
            _rules = new List<DMFWorkflowRule>();
        }

        /// <summary>
        /// Only replacing the list raises PropertyChanged for "Rules"; adding to or removing from
        /// the existing list raises nothing. The setter accepts null, after which both ruleset
        /// methods throw at their foreach.
        /// </summary>
        public List<DMFWorkflowRule> Rules
        {
            get { return _rules; }
            set { _rules = value; NotifyPropertyChanged("Rules"); }
        }

        /// <summary>
        /// Every rule is added, enabled or not, with no exception handling, so one rule whose
        /// GetWorkflowRule throws makes the whole call throw.
        /// </summary>
        public RuleSet GetWorkflowRulesetIncludingDisabled()
        {
            var set = new RuleSet("MailRules");

            foreach (var i in Rules)
            {
                set.Rules.Add(i.GetWorkflowRule());
            }

            return set;
        }

        /// <summary>
        /// Only enabled rules are added. Each rule has its own try, so a rule that throws is left
        /// out and the rest still go in: with three enabled rules where the second throws, the set
        /// holds the first and third.
        /// </summary>
        public RuleSet GetWorkflowRuleset()
        {
            var set = new RuleSet("MailRules");

            foreach (var i in Rules)
            {
                try
                {
                    if (i.RuleEnabled)
                    {
                        set.Rules.Add(i.GetWorkflowRule());
                    }
                }
                catch (System.Exception ex)
                { 
                }
            }

            return set;
        }

        /// <summary>
        /// Raises PropertyChanged with the given name only when a handler is attached.
        /// </summary>
        public void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public delegate void PropertyChangedEventHandler(object sender, System.ComponentModel.PropertyChangedEventArgs e);
    }

    /// <summary>
    /// The KnownType entry lets IncomingWorkflowRule objects stand behind the interface-typed Rules
    /// list when it is written or read back.
    /// </summary>
    [System.Runtime.Serialization.DataContract]
    [System.Runtime.Serialization.KnownType(typeof(IncomingWorkflowRule))]
    public class IncomingWorkflowRules : RallaVik.DMF.Extensibility.Outlook.IWorkflowRules, System.ComponentModel.INotifyPropertyChanged
    {
        private System.Collections.Generic.IList<RallaVik.DMF.Extensibility.Outlook.IWorkflowRule> _rules;

        [System.Runtime.Serialization.DataMember]
        public System.Collections.Generic.IList<RallaVik.DMF.Extensibility.Outlook.IWorkflowRule> Rules
        {
            get { return _rules; }
            set { _rules = value; NotifyPropertyChanged("Rules"); }
        }

        public RuleSet GetWorkflowRulesetIncludingDisabled()
        {
            var set = new RuleSet("MailRules");

            foreach (var i in Rules)
            {
                set.Rules.Add(i.GetWorkflowRule());
            }            

            return set;
        }


        /// <summary>
        /// Same filtering as the obsolete class: enabled rules only, and a rule that throws is
        /// skipped while the loop goes on.
        /// </summary>
        public RuleSet GetWorkflowRuleset()
        {
            var set = new RuleSet("MailRules");

            foreach (var i in Rules)
            {
                try
                {
                    if (i.RuleEnabled)
                    {
                        set.Rules.Add(i.GetWorkflowRule());
                    }
                }
                catch (System.Exception ex)
                { 
                }
            }

            return set;
        }

        /// <summary>
        /// Starts with an empty List so rules can be added straight away.
        /// </summary>
        public IncomingWorkflowRules()
        {
            _rules = new List<RallaVik.DMF.Extensibility.Outlook.IWorkflowRule>();
        }

        /// <summary>
        /// NonSerialized on the backing field keeps event subscribers out of binary serialization
        /// of this object.
        /// </summary>
        [field: System.NonSerialized]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// A plain substring test on "&lt;DMFWorkflowRules" picks the upgrade path, so any text
        /// holding that tag takes it. Any exception from either first path, including a failed
        /// upgrade, sends the same string to the element-by-element parser in the catch block.
        /// </summary>
        public RallaVik.DMF.Extensibility.Outlook.IWorkflowRules DeserializeWorkflowRules(string xmlString)
        {
            RallaVik.DMF.Extensibility.Outlook.IWorkflowRules rules;

            try
            {
                if (xmlString.Contains("<DMFWorkflowRules"))
                {
                    rules = UpgradeRules(xmlString, typeof(DMFWorkflowRules));
                }
                else
                {
                    // These known types name the concrete classes behind the interface-typed
                    // members (the rule list, its expressions and their MailProperty) so the
                    // data-contract reader can create them.
                    Type[] types = { typeof(IncomingWorkflowRules), typeof(System.Collections.Generic.IList<IncomingWorkflowRule>), typeof(WorkflowRule), typeof(System.Collections.Generic.IList<WorkflowExpression>), typeof(RallaVik.DMF.Outlook.Rules.WorkflowExpression), typeof(RallaVik.DMF.Outlook.Rules.ExpressionProperty) };
                    rules = (RallaVik.DMF.Extensibility.Outlook.IWorkflowRules)RallaVik.DMF.Outlook.Rules.Utility.Serializer.DataContractDeSerialize(xmlString, typeof(RallaVik.DMF.Outlook.Rules.IncomingWorkflowRules), types);
                }
               
            }
            catch
            {
                // Exceptions raised in this fallback are not caught. If a rule lacks Name,
                // RuleEnabled, SaveWebAppPath, SavePath or Scope, or an expression lacks one of
                // its child elements, Element(...) returns null and reading .Value throws out of
                // the method.
                var newRules = new RallaVik.DMF.Outlook.Rules.IncomingWorkflowRules();
                var doc = OutgoingWorkflowRules.ParseWithoutNamespaces(xmlString);
                // Descendants finds rule elements at any depth. Element names are reduced to
                // their local names, so the plain string name matches.
                var xnList = doc.Descendants("IncomingWorkflowRule").ToList();
                
                foreach (var node in xnList)
                {
                    var expressions = new List<RallaVik.DMF.Extensibility.Outlook.IWorkflowExpression>();

                    // Collects WorkflowExpression elements at any depth under this rule, in
                    // document order, so the rebuilt rule keeps the stored expression order.
                    var expList = node.Descendants("WorkflowExpression").ToList();


                    foreach (var expNode in expList)
                    {
                        // Convert.ToBoolean accepts "true" or "false" in any case, and Enum.Parse
                        // is called with ignoreCase true, so "any" and "Any" give the same
                        // RuleMatchType; other text throws. MailProperty is read from the first
                        // MailProperty element, and First throws if there is none.
                        var exp = new RallaVik.DMF.Outlook.Rules.WorkflowExpression
                        {
                            MatchEntireWord = System.Convert.ToBoolean(expNode.Element("MatchEntireWord").Value),
                            CaseSensitive = System.Convert.ToBoolean(expNode.Element("CaseSensitive").Value),                            
                            KeywordMatchType = (RallaVik.DMF.Extensibility.Outlook.RuleMatchType)System.Enum.Parse(typeof(RallaVik.DMF.Extensibility.Outlook.RuleMatchType), expNode.Element("KeywordMatchType").Value, true),
                            Keywords = expNode.Element("Keywords").Value,                            
                            MailProperty = new RallaVik.DMF.Outlook.Rules.ExpressionProperty(expNode.Descendants("MailProperty").First().Element("DisplayName").Value, expNode.Descendants("MailProperty").First().Element("PropertyName").Value),
                        };

                        expressions.Add(exp);                        
                    }

                    // Unlike UpgradeRules, this path keeps the Scope text exactly as stored.
                    var incomingRule = new RallaVik.DMF.Outlook.Rules.IncomingWorkflowRule
                    {
                        Expressions = expressions,
                        RuleEnabled = System.Convert.ToBoolean(node.Element("RuleEnabled").Value),
                        Name = node.Element("Name").Value,
                        SaveWebAppPath = node.Element("SaveWebAppPath").Value,
                        SavePath = node.Element("SavePath").Value,
                        Scope = node.Element("Scope").Value
                    };            

                    newRules.Rules.Add(incomingRule);
                }

                rules = newRules;
            }


            return rules;
        }

        /// <summary>
        /// Builds a fresh IncomingWorkflowRules with one IncomingWorkflowRule per old rule, copying
        /// the name, the enabled flag and both paths, and setting Scope to RuleScope.Incoming as
        /// text. The cast expects oldRuleType to be DMFWorkflowRules, which is what the caller
        /// passes.
        /// </summary>
        private RallaVik.DMF.Extensibility.Outlook.IWorkflowRules UpgradeRules(string xmlFromReg, Type oldRuleType)
        {
            var oldRules = (DMFWorkflowRules)RallaVik.DMF.Outlook.Rules.Utility.Serializer.DeSerializeXml(xmlFromReg, oldRuleType, null);
            RallaVik.DMF.Extensibility.Outlook.IWorkflowRules newRules = new IncomingWorkflowRules();           

            foreach (var oldRule in oldRules.Rules)
            {
                RallaVik.DMF.Extensibility.Outlook.IWorkflowRule newRule = new IncomingWorkflowRule
                {
                    Name = oldRule.Name,
                    RuleEnabled = oldRule.RuleEnabled,
                    SavePath = oldRule.SavePath,
                    SaveWebAppPath = oldRule.SaveWebAppPath,
                    Scope = RallaVik.DMF.Extensibility.Outlook.RuleScope.Incoming.ToString(),
                    Expressions = new System.Collections.Generic.List<RallaVik.DMF.Extensibility.Outlook.IWorkflowExpression>()
                };

                foreach (var exp in oldRule.Expressions)
                {
                    // MatchEntireWord is not copied, so each upgraded expression keeps the default
                    // false and tests by substring. MailProperty gets a new ExpressionProperty
                    // rather than sharing the old object.
                    RallaVik.DMF.Extensibility.Outlook.IWorkflowExpression newExp = new WorkflowExpression
                    {
                        CaseSensitive = exp.CaseSensitive,
                        Keywords = exp.Keywords,                        
                        MailProperty = new ExpressionProperty(exp.MailProperty.DisplayName, exp.MailProperty.PropertyName),
                    };

                    // Maps MatchType to RuleMatchType member by member. A value outside All, Any
                    // and None sets nothing and leaves the property at the enum's default value.
                    switch (exp.KeywordMatchType)
                    {
                        case MatchType.All:
                            newExp.KeywordMatchType = RallaVik.DMF.Extensibility.Outlook.RuleMatchType.All;
                            break;

                        case MatchType.Any:
                            newExp.KeywordMatchType = RallaVik.DMF.Extensibility.Outlook.RuleMatchType.Any;
                            break;

                        case MatchType.None:
                            newExp.KeywordMatchType = RallaVik.DMF.Extensibility.Outlook.RuleMatchType.None;
                            break;            
                    }

                    newRule.Expressions.Add(newExp);
                }

                newRules.Rules.Add(newRule);
            }

            return newRules;
        }

        /// <summary>
        /// The known types list lets the interface-typed rule list, expressions and MailProperty be
        /// written with their concrete classes.
        /// </summary>
        public string SerializeWorkflowRulesToString(RallaVik.DMF.Extensibility.Outlook.IWorkflowRules rules)
        {
            Type[] types = { typeof(System.Collections.Generic.IList<IncomingWorkflowRule>), typeof(IncomingWorkflowRule), typeof(System.Collections.Generic.IList<WorkflowExpression>), typeof(RallaVik.DMF.Outlook.Rules.WorkflowExpression), typeof(RallaVik.DMF.Outlook.Rules.ExpressionProperty) };
            return RallaVik.DMF.Outlook.Rules.Utility.Serializer.DataContractSerialize(rules, types);
        }

        public delegate void PropertyChangedEventHandler(object sender, System.ComponentModel.PropertyChangedEventArgs e);

        /// <summary>
        /// The scope argument is not used; the result comes straight from
        /// MailUtility.GetUrlFromRuleset for the given RuleSet and mail item.
        /// </summary>
        public RallaVik.DMF.Extensibility.Outlook.IMatchedRule GetMatchedRuleLocation(RuleSet rs, RallaVik.DMF.Extensibility.Outlook.IMailItem mailItem, RallaVik.DMF.Extensibility.Outlook.RuleScope scope)
        {
            return Utility.MailUtility.GetUrlFromRuleset(rs, mailItem);
        }

        /// <summary>
        /// Ignores scope and stopRuleEvaluationAfterFirstMatch, and always returns a list of
        /// exactly one item: the same result GetMatchedRuleLocation would give.
        /// </summary>
        public IList<RallaVik.DMF.Extensibility.Outlook.IMatchedRule> GetMatchedRuleLocations(RuleSet rs, RallaVik.DMF.Extensibility.Outlook.IMailItem mailItem, RallaVik.DMF.Extensibility.Outlook.RuleScope scope, bool stopRuleEvaluationAfterFirstMatch = true)
        {
            return new List<RallaVik.DMF.Extensibility.Outlook.IMatchedRule>() { Utility.MailUtility.GetUrlFromRuleset(rs, mailItem) };
        }
    }
}
