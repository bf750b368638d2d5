// Stand-in for System.Workflow.ComponentModel.Compiler.ITypeProvider (WF 3, empty in Mono).
namespace System.Workflow.ComponentModel.Compiler
{
    public interface ITypeProvider
    {
    }
}
