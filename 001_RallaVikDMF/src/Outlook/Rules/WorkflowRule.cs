/*
 * Abstract base for a mail rule: it holds the rule's expressions, save paths, scope and flags,
 * raises PropertyChanged on each set, and turns itself into a Windows Workflow Rule.
 * GetWorkflowRule asks GetWorkflowExpression for one combined condition, built by joining the
 * expressions' own CodeDom conditions through WorkflowHelper.JoinExpressions. When that condition
 * holds, the rule's actions write SavePath and SaveWebAppPath to the Location and WebAppUrl
 * properties of the object the RuleSet runs against, and then halt the RuleSet. Eight properties
 * are DataContract members, while AddressProperty and RuleType are not.
 */
using System;
using System.CodeDom;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.Serialization;
using RallaVik.DMF.Extensibility.Outlook;

namespace RallaVik.DMF.Outlook.Rules
{
    /// <summary>
    /// The KnownType entries let the interface-typed Expressions and SavePathProperty members
    /// deserialize to these concrete classes.
    /// </summary>
    [DataContract]
    [KnownType(typeof (WorkflowExpression))]
    [KnownType(typeof (Workflow.SavePathProperty))]
    public abstract class WorkflowRule : IWorkflowRule, INotifyPropertyChanged
    {
        private IList<IWorkflowExpression> _expressions;
        private ISavePathProperty _savePathProperty;
        private bool _ruleEnabled;
        private string _savePath;
        private string _name;
        private string _saveWebAppPath;
        private string _scope;
        private bool _allowInsertingTag;
        private string _addressProperty;
        private OutgoingRuleType _ruleType;

        [DataMember(Order = 0, Name = "Expressions")]
        public IList<IWorkflowExpression> Expressions
        {
            get { return _expressions; }
            set
            {
                _expressions = value;
                NotifyPropertyChanged("Expressions");
            }
        }

        [DataMember(Order = 1, Name = "RuleEnabled")]
        public bool RuleEnabled
        {
            get { return _ruleEnabled; }
            set
            {
                _ruleEnabled = value;
                NotifyPropertyChanged("RuleEnabled");
            }
        }

        [DataMember(Order = 2, Name = "SavePath")]
        public string SavePath
        {
            get { return _savePath; }
            set
            {
                _savePath = value;
                NotifyPropertyChanged("SavePath");
            }
        }

        [DataMember(Order = 3, Name = "Name")]
        public string Name
        {
            get { return _name; }
            set
            {
                _name = value;
                NotifyPropertyChanged("Name");
            }
        }

        [DataMember(Order = 4, Name = "SaveWebAppPath")]
        public string SaveWebAppPath
        {
            get { return _saveWebAppPath; }
            set
            {
                _saveWebAppPath = value;
                NotifyPropertyChanged("SaveWebAppPath");
            }
        }

        [DataMember(Order = 5, Name = "Scope")]
        public string Scope
        {
            get { return _scope; }
            set
            {
                _scope = value;
                NotifyPropertyChanged("Scope");
            }
        }

        [DataMember(Order = 6, Name = "AllowInsertingTag")]
        public bool AllowInsertingTag
        {
            get { return _allowInsertingTag; }
            set
            {
                _allowInsertingTag = value;
                NotifyPropertyChanged("AllowInsertingTag");
            }
        }

        [DataMember(Order = 7, Name = "SavePathProperty")]
        public ISavePathProperty SavePathProperty
        {
            get { return _savePathProperty; }
            set
            {
                _savePathProperty = value;
                NotifyPropertyChanged("SavePathProperty");
            }
        }

        /// <summary>
        /// IgnoreDataMember keeps this property and RuleType out of the XML, so after a
        /// DataContract round trip both hold their default values.
        /// </summary>
        [IgnoreDataMember]
        public string AddressProperty
        {
            get { return _addressProperty; }
            set
            {
                _addressProperty = value; 
                NotifyPropertyChanged("AddressProperty");
            }
        }

        [IgnoreDataMember]
        public OutgoingRuleType RuleType
        {
            get { return _ruleType; }
            set
            {
                _ruleType = value;
                NotifyPropertyChanged("RuleType");    
            }
        }

        #region INotifyPropertyChanged

        [field: NonSerialized]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public delegate void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e);

        #endregion

        #region Constructors
        /// <summary>
        /// Leaves Expressions null, so callers must assign a list before GetWorkflowExpression
        /// enumerates it.
        /// </summary>
        public WorkflowRule(){}
        /// <summary>
        /// A rule built this way starts enabled, with an empty expression list. Scope,
        /// AllowInsertingTag and SavePathProperty keep their defaults.
        /// </summary>
        public WorkflowRule(String name, String path, String webAppPath)
            : this()
        {
            Name = name;
            SavePath = path;
            RuleEnabled = true;
            SaveWebAppPath = webAppPath;
            Expressions = new List<IWorkflowExpression>();
        }
        #endregion

        #region Interface

        /// <summary>
        /// MemberwiseClone makes a shallow copy. The clone shares the same Expressions list and
        /// SavePathProperty object, so editing them through one rule changes the other. The
        /// PropertyChanged delegate is copied as well, so the original's subscribers are also told
        /// of the clone's changes.
        /// </summary>
        public IWorkflowRule Clone()
        {
            return (IWorkflowRule)this.MemberwiseClone();
        }

        public void NotifyPropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Copies only Name and SavePath from source. Expressions, flags, scope and the web app
        /// path are left as they are.
        /// </summary>
        public void UpdateValues(IWorkflowRule source)
        {
            Name = source.Name;
            SavePath = source.SavePath;
        }

        #endregion

        #region Workflow Serialization and Deserialization

        /// <summary>
        /// ANDs every non-Regex expression into one CodeDom condition. Regex expressions, and
        /// expressions that give no condition, are skipped here. Each item is cast to the
        /// concrete WorkflowExpression, so any other IWorkflowExpression implementation throws
        /// InvalidCastException. With no usable expressions the result is null.
        /// </summary>
        public System.CodeDom.CodeExpression GetWorkflowExpression()
        {
            // Collects the non-null conditions in expression order. current always points at the
            // last node added.
            LinkedList<System.CodeDom.CodeExpression> codeExpressions = new LinkedList<System.CodeDom.CodeExpression>();
            LinkedListNode<System.CodeDom.CodeExpression> current = null;
            foreach (RallaVik.DMF.Outlook.Rules.WorkflowExpression workflowExpression in Expressions)
            {
                System.CodeDom.CodeExpression expression = workflowExpression.KeywordMatchType != RuleMatchType.Regex ? workflowExpression.GetWorkflowExpression() : null;
                if (expression != null)
                {
                    if (current == null)
                    {
                        current = codeExpressions.AddFirst(expression);
                    }
                    else
                    {
                        current = codeExpressions.AddAfter(current, expression);
                    }
                }
            }

            LinkedListNode<System.CodeDom.CodeExpression> next = codeExpressions.First;

            System.CodeDom.CodeExpression output = null;
            // Folds the list from left to right. With conditions A, B and C, the first pass sets
            // output to Join(A, B) and moves on to C, and the next pass gives Join(Join(A, B), C).
            // A single condition is returned without joining.
            while (next != null)
            {
                if (output != null)
                {
                    output = WorkflowHelper.JoinExpressions(output, next.Value, RuleMatchType.All);
                    next = next.Next;
                }
                else
                {
                    if (next.Next == null)
                    {
                        output = next.Value;
                        next = null;
                    }
                    else
                    {
                        output = WorkflowHelper.JoinExpressions(next.Value, next.Next.Value, RuleMatchType.All);
                        next = next.Next.Next;
                    }
                }
            }
            return output;
        }

        public System.Workflow.Activities.Rules.Rule GetWorkflowRule()
        {
            System.Workflow.Activities.Rules.Rule rule = new System.Workflow.Activities.Rules.Rule(Name);
            System.CodeDom.CodeThisReferenceExpression thisExpression = new System.CodeDom.CodeThisReferenceExpression();
            // Assigns SavePath to this.Location, where this is the object the RuleSet executes
            // against. That object needs a writable Location property, and a WebAppUrl property
            // for the second action.
            System.CodeDom.CodeAssignStatement assignStatement = new System.CodeDom.CodeAssignStatement(new System.CodeDom.CodePropertyReferenceExpression(thisExpression, "Location"), new System.CodeDom.CodePrimitiveExpression(SavePath));
            // When there are no conditions, the literal false is used, so a rule without usable
            // expressions never fires.
            rule.Condition = new System.Workflow.Activities.Rules.RuleExpressionCondition(GetWorkflowExpression() ?? new System.CodeDom.CodePrimitiveExpression(false));
            rule.ThenActions.Add(new System.Workflow.Activities.Rules.RuleStatementAction(assignStatement));
            System.CodeDom.CodeAssignStatement assignStatementForWebApp = new System.CodeDom.CodeAssignStatement(new System.CodeDom.CodePropertyReferenceExpression(thisExpression, "WebAppUrl"), new System.CodeDom.CodePrimitiveExpression(SaveWebAppPath));
            rule.ThenActions.Add(new System.Workflow.Activities.Rules.RuleStatementAction(assignStatementForWebApp));
            // The halt action is added last, so once this rule fires, no further rules in the
            // RuleSet run and the Location and WebAppUrl it set are kept.
            rule.ThenActions.Add(new System.Workflow.Activities.Rules.RuleHaltAction());
            return rule;
        }
        #endregion

    }
}
