/*
 * Rule enums: MatchType gives keyword match modes, RuleType numbers directions 1–3 and kinds 4–5.
 */
namespace RallaVik.DMF.Outlook.Rules

{

    public enum MatchType

    {

        All,

        Any,

        None,

        Regex

    }

    public enum RuleType

    {

        Incoming = 1,

        Outgoing = 2,

        Both = 3,

        Address = 4,

        Content = 5

    }

}
