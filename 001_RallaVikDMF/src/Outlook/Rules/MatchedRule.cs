/*
 * Carries the outcome of a rule match as plain settable properties, with no logic of its own.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.Outlook.Rules
{
    [KnownType(typeof(RallaVik.DMF.Outlook.Rules.Workflow.SavePathProperty))]
    public class MatchedRule : RallaVik.DMF.Extensibility.Outlook.IMatchedRule
    {
        public string SavePath
        {
            get;
            set;
        }

        public string SaveWebAppPath
        {
            get;
            set;
        }

        public string UrlToSearch
        {
            get;
            set;
        }

        public string TrackingTag
        {
            get;
            set;
        }

        public string RuleName
        {
            get;
            set;
        }

        /// <summary>
        /// The KnownType attribute on the class names SavePathProperty as a concrete class a
        /// serializer may meet behind this interface-typed property.
        /// </summary>
        public RallaVik.DMF.Extensibility.Outlook.ISavePathProperty SavePathProperty { get; set; }       
    }
}
