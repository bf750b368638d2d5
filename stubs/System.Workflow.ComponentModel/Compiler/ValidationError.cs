// Stand-in for System.Workflow.ComponentModel.Compiler.ValidationError (WF 3, empty in Mono).
namespace System.Workflow.ComponentModel.Compiler
{
    public sealed class ValidationError
    {
        public ValidationError(string errorText, int errorNumber)
        {
            ErrorText = errorText;
            ErrorNumber = errorNumber;
        }

        public string ErrorText { get; }

        public int ErrorNumber { get; }

        public override string ToString() => ErrorText;
    }
}
