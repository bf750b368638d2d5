using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.Outlook.Rules.Utility;
using RallaVik.DMF.Outlook.Rules.Workflow;
using Xunit;

namespace DMF.Tests.OutlookRules
{
    public class RuleSetXmlTests
    {
        private static WorkflowExpression Subject(string keywords, RuleMatchType type) =>
            new WorkflowExpression { MailProperty = new ExpressionProperty("Subject", "Subject"), Keywords = keywords, KeywordMatchType = type, MatchEntireWord = true };

        [Fact]
        public void SavedRules_LoadBack_ForBothDirections()
        {
            var outgoing = new OutgoingWorkflowRules();
            var rule = new OutgoingWorkflowRule("Cases", "https://sp/sites/Cases", "https://sp") { Scope = "Outgoing", AllowInsertingTag = true,
                SavePathProperty = new SavePathProperty { ObjectType = "Folder", InternalName = "Title", Value = "x" } };
            rule.Expressions.Add(Subject("Case 42", RuleMatchType.All));
            outgoing.Rules.Add(rule);

            var loaded = outgoing.DeserializeWorkflowRules(outgoing.SerializeWorkflowRulesToString(outgoing)).Rules.Single();
            Assert.IsType<OutgoingWorkflowRule>(loaded);
            Assert.Equal(("Cases", "https://sp/sites/Cases", "https://sp", "Outgoing", true, true), (loaded.Name, loaded.SavePath, loaded.SaveWebAppPath, loaded.Scope, loaded.RuleEnabled, loaded.AllowInsertingTag));
            Assert.Equal("Folder", ((WorkflowRule)loaded).SavePathProperty.ObjectType);
            var exp = loaded.Expressions.Single();
            Assert.Equal(("Case 42", RuleMatchType.All, "Subject", true), (exp.Keywords, exp.KeywordMatchType, exp.MailProperty.PropertyName, exp.MatchEntireWord));

            var incoming = new IncomingWorkflowRules();
            var inRule = new IncomingWorkflowRule("In", "https://sp/sites/In", "https://sp") { Scope = "Incoming" };
            inRule.Expressions.Add(Subject("Invoice", RuleMatchType.None));
            incoming.Rules.Add(inRule);

            var inLoaded = incoming.DeserializeWorkflowRules(incoming.SerializeWorkflowRulesToString(incoming)).Rules.Single();
            Assert.IsType<IncomingWorkflowRule>(inLoaded);
            Assert.Equal(("In", "Incoming", RuleMatchType.None), (inLoaded.Name, inLoaded.Scope, inLoaded.Expressions.Single().KeywordMatchType));
        }

        private const string HandWrittenExpression =
            "<Expressions><WorkflowExpression><KeywordMatchType>any</KeywordMatchType><Keywords>a b</Keywords><CaseSensitive>true</CaseSensitive>" +
            "<MailProperty><DisplayName>To</DisplayName><PropertyName>ToSMTPAddresses</PropertyName></MailProperty><MatchEntireWord>false</MatchEntireWord></WorkflowExpression></Expressions>";

        private static string HandWritten(string ruleElement) =>
            "<Rules><" + ruleElement + ">" + HandWrittenExpression + "<RuleEnabled>true</RuleEnabled><SavePath>https://sp/a</SavePath><Name>R</Name>" +
            "<SaveWebAppPath>https://sp</SaveWebAppPath><Scope>Both</Scope></" + ruleElement + "></Rules>";

        [Fact]
        public void RulesOutsideTheDataContractForm_AreReadByElementName()
        {
            var outRule = new OutgoingWorkflowRules().DeserializeWorkflowRules(HandWritten("OutgoingWorkflowRule")).Rules.Single();
            var inRule = new IncomingWorkflowRules().DeserializeWorkflowRules(HandWritten("IncomingWorkflowRule")).Rules.Single();

            foreach (var rule in new[] { outRule, inRule })
            {
                Assert.Equal(("R", "https://sp/a", "Both", true), (rule.Name, rule.SavePath, rule.Scope, rule.RuleEnabled));
                var exp = rule.Expressions.Single();
                Assert.Equal((RuleMatchType.Any, "a b", true, "ToSMTPAddresses"), (exp.KeywordMatchType, exp.Keywords, exp.CaseSensitive, exp.MailProperty.PropertyName));
            }
            Assert.IsType<OutgoingWorkflowRule>(outRule);
            Assert.IsType<IncomingWorkflowRule>(inRule);
        }

        private const string LegacyRules =
            "<?xml version=\"1.0\"?><DMFWorkflowRules xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"><Rules><DMFWorkflowRule>" +
            "<Name>Old</Name><RuleEnabled>false</RuleEnabled><SavePath>https://sp/sites/Old</SavePath><SaveWebAppPath>https://sp</SaveWebAppPath><Expressions>" +
            "<DMFWorkflowExpression><CaseSensitive>true</CaseSensitive><Keywords>x y</Keywords><MailProperty><DisplayName>From</DisplayName><PropertyName>FromSMTPAddresses</PropertyName></MailProperty><KeywordMatchType>None</KeywordMatchType></DMFWorkflowExpression>" +
            "<DMFWorkflowExpression><CaseSensitive>false</CaseSensitive><Keywords>z</Keywords><MailProperty><DisplayName>Subject</DisplayName><PropertyName>Subject</PropertyName></MailProperty><KeywordMatchType>All</KeywordMatchType></DMFWorkflowExpression>" +
            "</Expressions></DMFWorkflowRule></Rules></DMFWorkflowRules>";

        [Fact]
        public void LegacyRules_AreUpgraded_WithTheScopeOfTheCollectionThatReadsThem()
        {
            var outRule = new OutgoingWorkflowRules().DeserializeWorkflowRules(LegacyRules).Rules.Single();
            var inRule = new IncomingWorkflowRules().DeserializeWorkflowRules(LegacyRules).Rules.Single();

            Assert.Equal("Outgoing", outRule.Scope);
            Assert.Equal("Incoming", inRule.Scope);
            foreach (var rule in new[] { outRule, inRule })
            {
                Assert.Equal(("Old", false, "https://sp/sites/Old", "https://sp"), (rule.Name, rule.RuleEnabled, rule.SavePath, rule.SaveWebAppPath));
                Assert.Equal(new[] { RuleMatchType.None, RuleMatchType.All }, rule.Expressions.Select(e => e.KeywordMatchType).ToArray());
                Assert.Equal(new[] { "FromSMTPAddresses", "Subject" }, rule.Expressions.Select(e => e.MailProperty.PropertyName));
                Assert.Equal(new[] { "x y", "z" }, rule.Expressions.Select(e => e.Keywords));
                Assert.True(rule.Expressions[0].CaseSensitive);
            }
        }

        [DataContract] public class Shelf { [DataMember] public Book Book { get; set; } [DataMember] public object Label { get; set; } }
        [DataContract] public class Book { [DataMember] public string Title { get; set; } }
        [DataContract] public class Novel : Book { }
        [DataContract] public class Series<T> : Book { [DataMember] public T Volume { get; set; } }

        private static DataContractSerializer ShelfSerializer => new DataContractSerializer(typeof(Shelf), null, int.MaxValue, false, false, null, new SharedTypeResolver());

        private static string Write(Shelf shelf)
        {
            var stream = new MemoryStream();
            ShelfSerializer.WriteObject(stream, shelf);
            return System.Text.Encoding.UTF8.GetString(stream.ToArray());
        }

        private static Shelf Read(string xml) => (Shelf)ShelfSerializer.ReadObject(XmlReader.Create(new StringReader(xml)));

        /// <summary>
        /// The rules' resolver reads a derived type back where its base type is declared; a type that the data names where it
        /// is not expected (where object is declared, or as the generic argument of an expected type) is refused instead of created.
        /// </summary>
        [Fact]
        public void TheRulesResolver_ReadsDerivedTypesOfTheDeclaredType_ButNoOtherTypeTheDataNames()
        {
            Assert.Equal("Emma", Assert.IsType<Novel>(Read(Write(new Shelf { Book = new Novel { Title = "Emma" } })).Book).Title);

            // the type's full name and its assembly, as the resolver writes a type that is not known
            string labelled = Write(new Shelf()).Replace("<Label i:nil=\"true\"/>",
                "<Label i:type=\"a:System.Version\" xmlns:a=\"mscorlib\" xmlns:b=\"http://schemas.datacontract.org/2004/07/System\">" +
                "<b:_Build>-1</b:_Build><b:_Major>1</b:_Major><b:_Minor>2</b:_Minor><b:_Revision>-1</b:_Revision></Label>");
            Assert.Throws<SerializationException>(() => Read(labelled));
            Assert.Throws<SerializationException>(() => Read(Write(new Shelf { Book = new Series<Version> { Volume = new Version(3, 0) } })));
        }
    }
}
