// Stand-in for System.Workflow.ComponentModel.Compiler.ValidationErrorCollection (WF 3, empty in Mono).
namespace System.Workflow.ComponentModel.Compiler
{
    public sealed class ValidationErrorCollection : System.Collections.ObjectModel.Collection<ValidationError>
    {
    }
}
