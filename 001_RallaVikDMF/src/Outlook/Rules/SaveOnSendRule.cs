namespace RallaVik.DMF.Outlook.Rules
{
    /// <summary>
    /// One rule of the older SaveOnSendRules format: Match holds the ';'-separated keywords or
    /// addresses, Type says whether they are looked for in an address field or in the content.
    /// </summary>
    public class SaveOnSendRule : WorkflowRule
    {
        public RuleType Type { get; set; }

        public string Match { get; set; }
    }
}
