/*
 * Describes one keyword test on a mail property and turns it into a CodeDom boolean expression for
 * a workflow rule. Every property setter raises PropertyChanged, even when the value is unchanged.
 * GetWorkflowExpression asks CreateListOfCodeExpressions for one comparison per keyword, built
 * through WorkflowHelper. It then folds them left to right with WorkflowHelper.JoinExpressions
 * according to KeywordMatchType. Keywords and MailProperty must be set before building, because
 * both are read without null checks.
 */
using RallaVik.DMF.Extensibility.Outlook;
using System;
using System.CodeDom;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.Serialization;

namespace RallaVik.DMF.Outlook.Rules
{
    [DataContract]    
    public class WorkflowExpressionBase : RallaVik.DMF.Extensibility.Outlook.IWorkflowExpression, INotifyPropertyChanged
    {
        public delegate void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e);

        private IExpressionProperty _mailProperty;
        private bool _caseSensitive;
        private bool _matchEntireWord;
        private string _keywords;
        private RuleMatchType _keywordMatchType;

        /// <summary>
        /// MemberwiseClone is shallow: the copy shares the same MailProperty object. The
        /// PropertyChanged backing field is copied too, so handlers attached to the original also
        /// fire for changes to the copy.
        /// </summary>
        public IWorkflowExpression Clone()
        {
            return (RallaVik.DMF.Extensibility.Outlook.IWorkflowExpression)MemberwiseClone();
        }

        /// <summary>
        /// DataMember Order fixes the element order 0 to 4 in written XML. The names match the
        /// elements the fallback parser in DMFWorkflowRules reads by name.
        /// </summary>
        [DataMember(Order = 0, Name = "KeywordMatchType")]
        public RuleMatchType KeywordMatchType
        {
            get { return _keywordMatchType; }
            set { _keywordMatchType = value; NotifyPropertyChanged("KeywordMatchType"); }
        }

        [DataMember(Order = 1, Name = "Keywords")]
        public string Keywords
        {
            get { return _keywords; }
            set { _keywords = value; NotifyPropertyChanged("Keywords"); }
        }

        [DataMember(Order = 2, Name = "CaseSensitive")]
        public bool CaseSensitive
        {
            get { return _caseSensitive; }
            set { _caseSensitive = value; NotifyPropertyChanged("CaseSensitive"); }
        }

        [DataMember(Order = 3, Name = "MailProperty")]
        public IExpressionProperty MailProperty
        {
            get { return _mailProperty; }
            set { _mailProperty = value; NotifyPropertyChanged("MailProperty"); }
        }

        [DataMember(Order = 4, Name = "MatchEntireWord")]
        public bool MatchEntireWord
        {
            get { return _matchEntireWord; }
            set { _matchEntireWord = value; NotifyPropertyChanged("MatchEntireWord"); }
        }

        public WorkflowExpressionBase()
        {
        }

        public void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        [field: NonSerialized]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Folds the list left to right. Keywords "a b c" with Any give the list [A, B, C]. The
        /// first pass joins A and B into (A || B) and jumps to C, the next gives ((A || B) || C),
        /// and then node is null. One keyword returns its comparison unchanged, and no keywords
        /// returns null.
        /// </summary>
        public CodeExpression GetWorkflowExpression()
        {                       
            var expressions = CreateListOfCodeExpressions();
            var node = expressions.First;
            CodeExpression returnExpression = null;

            while (node != null)
            {
                if (returnExpression != null)
                {
                    returnExpression = WorkflowHelper.JoinExpressions(returnExpression, node.Value, KeywordMatchType);
                    node = node.Next;
                }
                else
                {
                    // A single-item list has nothing to join with, so its only expression is
                    // returned as is.
                    if (node.Next == null)
                    {
                        returnExpression = node.Value;
                        node = null;
                    }
                    else
                    {
                        returnExpression = WorkflowHelper.JoinExpressions(node.Value, node.Next.Value, KeywordMatchType);
                        node = node.Next.Next;
                    }
                }
            }

            return returnExpression;

        }

        /// <summary>
        /// Splits Keywords on the space character only and drops empty entries, so "a  b" gives two
        /// keywords while a tab stays inside a keyword. A null Keywords throws at Split. Each new
        /// node is added after the previous one, so the list keeps keyword order.
        /// </summary>
        private LinkedList<CodeExpression> CreateListOfCodeExpressions()
        {
            var expressions = new LinkedList<CodeExpression>();
            LinkedListNode<CodeExpression> node = null;

            foreach (var keyword in Keywords.Split(new[] { Convert.ToChar(" ") }, StringSplitOptions.RemoveEmptyEntries))
            {                
                if (node == null)
                {
                    node = AddFirstCodeExpression(expressions, keyword);
                }
                else
                {
                    // For None each keyword gets a negative test, which JoinExpressions joins with
                    // AND, so the rule holds only when no keyword is found. All and Any use
                    // positive tests joined with AND or OR.
                    if (KeywordMatchType == RuleMatchType.None)
                    {
                        // MatchEntireWord chooses a whole-word regex test over a substring IndexOf
                        // test.
                        if (MatchEntireWord)
                        {
                            node = expressions.AddAfter(node, WorkflowHelper.CreateMailPropertyDoesNotMatchExactCaseExpression(MailProperty.PropertyName, keyword, CaseSensitive));
                        }
                        else
                        {
                            node = expressions.AddAfter(node, WorkflowHelper.CreateMailPropertyNotContainsCaseExpression(MailProperty.PropertyName, keyword, CaseSensitive));
                        }
                    }
                    else
                    {
                        if (MatchEntireWord)
                        {
                            node = expressions.AddAfter(node, WorkflowHelper.CreateMailPropertyMatchesExactCaseExpression(MailProperty.PropertyName, keyword, CaseSensitive));
                        }
                        else
                        {
                            node = expressions.AddAfter(node, WorkflowHelper.CreateMailPropertyContainsCaseExpression(MailProperty.PropertyName, keyword, CaseSensitive));
                        }
                    }
                }
            }


            return expressions;
        }


        /// <summary>
        /// Makes the same choice as the loop body, but for the first keyword, using AddFirst
        /// because the list is still empty. The returned node is where the loop adds the next
        /// keyword.
        /// </summary>
        private LinkedListNode<CodeExpression> AddFirstCodeExpression(LinkedList<CodeExpression> expressions, string currentKeyword)
        {
            LinkedListNode<CodeExpression> node;            

            if (KeywordMatchType == RuleMatchType.None)
            {
                if (MatchEntireWord)
                {
                    node = expressions.AddFirst(WorkflowHelper.CreateMailPropertyDoesNotMatchExactCaseExpression(MailProperty.PropertyName, currentKeyword, CaseSensitive));
                }
                else
                {
                    node = expressions.AddFirst(WorkflowHelper.CreateMailPropertyNotContainsCaseExpression(MailProperty.PropertyName, currentKeyword, CaseSensitive));
                }
            }
            else
            {
                if (MatchEntireWord)
                {
                    node = expressions.AddFirst(WorkflowHelper.CreateMailPropertyMatchesExactCaseExpression(MailProperty.PropertyName, currentKeyword, CaseSensitive));
                }
                else
                {
                    node = expressions.AddFirst(WorkflowHelper.CreateMailPropertyContainsCaseExpression(MailProperty.PropertyName, currentKeyword, CaseSensitive));
                }
            }

            return node;
        }
    }
}
