/*
 * Finds the first save location that a Windows Workflow RuleSet assigns to a mail item. Each rule
 * runs alone in a one-rule RuleSet, validated against the item's runtime type and executed with
 * the item as target, so a rule failing validation is skipped without blocking the rest. The first
 * rule after which the item, as an IWorkflowRuleItem, has a non-empty Location supplies path, rule
 * name and web application URL.
 */
using RallaVik.DMF.Extensibility.Outlook;


using System.Workflow.Activities.Rules;

using System.Workflow.ComponentModel.Compiler;



namespace RallaVik.DMF.Outlook.Rules.Utility

{
    public static class MailUtility

    {

        internal static IMatchedRule GetUrlFromRuleset(RuleSet rs, IMailItem mailItem)

        {

        // A null set or rule list, or no match at all, yields an empty MatchedRule rather than
        // null.
        if (rs?.Rules == null)

            {

            return new MatchedRule();

            }



        var itemType = mailItem.GetType();

            foreach (var rule in rs.Rules)

            {

                var rules = new RuleSet();



                rules.Rules.Add(rule);



                var ruleValidation = new RuleValidation(itemType, null);



                rules.Validate(ruleValidation);



                if (ruleValidation.Errors.Count != 0)

                {

                    continue;

                }



                var execution = new RuleExecution(ruleValidation, mailItem);



                rules.Execute(execution);



                if (execution.ThisObject is IWorkflowRuleItem ruleItem)

                {

                    var location = ruleItem.Location;



                    if (!string.IsNullOrEmpty(location))

                    {

                        return new MatchedRule { SavePath = location, RuleName = rule.Name, SaveWebAppPath = ruleItem.WebAppUrl };

                    }

                }

            }



        return new MatchedRule();

        }

    }

}
