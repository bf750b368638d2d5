/*
 * An Obsolete list of IWorkflowRule items that builds a "MailRules" RuleSet the same way as the
 * rule lists in DMFWorkflowRules.cs. One method takes every rule; the other takes only enabled
 * rules that do not throw.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Workflow.Activities.Rules;

namespace RallaVik.DMF.Outlook.Rules
{
    [System.Serializable]
    [System.Obsolete]
    public class SaveOnSendRules : INotifyPropertyChanged
    {        
        private IList<RallaVik.DMF.Extensibility.Outlook.IWorkflowRule> _rules;

        /// <summary>
        /// Replacing the list raises PropertyChanged, but changes made inside the list do not.
        /// Setting null makes both ruleset methods throw.
        /// </summary>
        public IList<RallaVik.DMF.Extensibility.Outlook.IWorkflowRule> Rules
        {
            get { return _rules; }
            set { _rules = value; NotifyPropertyChanged("Rules"); }
        }

        /// <summary>
        /// Includes disabled rules and catches nothing, so an exception from any rule's
        /// GetWorkflowRule leaves the method.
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

        public RuleSet GetWorkflowRuleset()
        {
            var set = new RuleSet("MailRules");

            foreach (var rule in Rules)
            {
                // The try wraps each rule on its own, so a throwing rule is dropped and later
                // rules are still added.
                try
                {
                    if (rule.RuleEnabled)
                    {
                        set.Rules.Add(rule.GetWorkflowRule());
                    }
                }
                catch (Exception ex)
                { 
                }
            }

            return set;
        }

        public SaveOnSendRules()
        {
            _rules = new List<RallaVik.DMF.Extensibility.Outlook.IWorkflowRule>();
        }

        public void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public delegate void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e);
    }
}
