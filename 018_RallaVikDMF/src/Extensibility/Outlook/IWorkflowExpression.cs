/*
 * One keyword test in a rule: the mail property to check, the keywords, the case and whole-word
 * options, and a RuleMatchType choosing how the keywords combine.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    [ComVisible(true)]
    [Guid("CAD6B1F7-861C-4F97-9BBA-2CC937F73EB6")]
    public interface IWorkflowExpression
    {
        IExpressionProperty MailProperty { get; set; }
        bool CaseSensitive { get; set; }
        bool MatchEntireWord { get; set; }
        string Keywords { get; set; }
        RallaVik.DMF.Extensibility.Outlook.RuleMatchType KeywordMatchType { get; set; }
        IWorkflowExpression Clone(); 
    }
}
