using System;
using System.Collections.Generic;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.Outlook.Rules.Utility;
using RallaVik.DMF.Outlook.Rules.Workflow;
using Xunit;

namespace DMF.Tests.OutlookRules
{
    public class InsertTagUtilityTests
    {
        private sealed class Location : ISPLocation
        {
            public string Path { get; set; }
            public string Name { get; set; }
            public string ListTitle { get; set; }
            public string WebTitle { get; set; }
            public bool IsFolder { get; set; }
            public string FileName => null;
            public string FilePath => null;
            public string ListPath => null;
            public Guid ListId => Guid.Empty;
            public IServer Server => null;
            public string WebUrl => null;
            public Guid WebId => Guid.Empty;
            public bool IsFile => false;
        }

        private static T Rule<T>(T rule, string savePath, string subjectKeywords, bool enabled = true, bool allowTag = true) where T : WorkflowRule
        {
            rule.Name = savePath;
            rule.SavePath = savePath;
            rule.RuleEnabled = enabled;
            rule.AllowInsertingTag = allowTag;
            rule.Expressions = new List<IWorkflowExpression> { new WorkflowExpression { MailProperty = new ExpressionProperty("Subject", "Subject"), Keywords = subjectKeywords } };
            return rule;
        }

        private static OutgoingWorkflowRules Rules(params IWorkflowRule[] rules) => new OutgoingWorkflowRules { Rules = new List<IWorkflowRule>(rules) };

        private static (bool, string, IWorkflowRule) Check(IWorkflowRules rules, string path, string name = null, bool isFolder = true, string list = null, string web = null)
        {
            var ok = InsertTagUtility.IsLocationValidForCorporateEmailFiling(new Location { Path = path, Name = name, IsFolder = isFolder, ListTitle = list, WebTitle = web }, rules, out var tag, out var rule);
            return (ok, tag, rule);
        }

        [Fact]
        public void PathRule_TagIsBuiltFromTheValuesCapturedOutOfTheSelectedPath()
        {
            var wanted = Rule(new OutgoingWorkflowRule(), "sites/Cases/<Client>/<Id>", @"Case\-(?<Client>[A-Z]+)\-(?<Id>\d+)");
            var rules = Rules(
                Rule(new OutgoingWorkflowRule(), "sites/Cases/<Id>/x", @"(?<Id>\d+)", enabled: false),
                Rule(new OutgoingWorkflowRule(), "sites/Cases/<Id>/x", @"(?<Id>\d+)", allowTag: false),
                wanted);

            Assert.Equal((true, "Case-ACME-42", (IWorkflowRule)wanted), Check(rules, "sites/Cases/ACME/42"));
            Assert.Equal((false, "", (IWorkflowRule)null), Check(rules, "sites/Cases/ACME/42a"));
            Assert.Equal((false, "", (IWorkflowRule)null), Check(rules, "sites/Cases/ACME"));
            Assert.Equal((false, "", (IWorkflowRule)null), Check(rules, "sites/Cases/42/x"));
        }

        [Fact]
        public void CorporateRuleWithSavePathProperty_MatchesOnTheTitleNamedByItsObjectType()
        {
            CorporateWorkflowRule Corporate(string savePath, string objectType) =>
                Rule(new CorporateWorkflowRule(), savePath, @"PRJ\-(?<Id>\d+)").With(r => r.SavePathProperty = new SavePathProperty { ObjectType = objectType, InternalName = "Title" });

            var folder = Rules(Corporate("sites/Cases/*2/Docs", "Folder"));
            Assert.Equal("PRJ-1234", Check(folder, "sites/Cases/Client/Project 1234 Plans/Docs").Item2);
            Assert.False(Check(folder, "sites/Cases/Project 1234/Docs").Item1);
            Assert.False(Check(folder, "sites/Cases/Client/Project 1234 Plans/Other").Item1);

            var library = Rules(Corporate("sites/Cases/*1/Docs", "Library"));
            Assert.Equal("PRJ-77", Check(library, "sites/Cases/P/Docs", list: "Library 77").Item2);

            var bySelection = Rules(Corporate("sites/Cases/*", "Folder"), Corporate("sites/Cases/*", "Site"));
            Assert.Equal("PRJ-5", Check(bySelection, "sites/Cases/a", name: "Project 5").Item2);
            Assert.False(Check(bySelection, "sites/Cases/a", name: "Project 5", isFolder: false, web: "Project 5").Item1);
        }

        [Fact]
        public void MalformedKeywords_MatchNoLocation()
        {
            var corporate = Rule(new CorporateWorkflowRule(), "sites/Cases/*", @"PRJ\-(?<Id>\d+").With(r => r.SavePathProperty = new SavePathProperty { ObjectType = "Folder", InternalName = "Title" });
            Assert.Equal((false, "", (IWorkflowRule)null), Check(Rules(corporate), "sites/Cases/a", name: "Anything"));
            Assert.Equal((false, "", (IWorkflowRule)null), Check(Rules(Rule(new OutgoingWorkflowRule(), "sites/Cases", @"PRJ\-(?<Id>\d+")), "sites/Cases"));
        }
    }

    internal static class RuleTestExtensions
    {
        public static T With<T>(this T value, Action<T> set)
        {
            set(value);
            return value;
        }
    }
}
