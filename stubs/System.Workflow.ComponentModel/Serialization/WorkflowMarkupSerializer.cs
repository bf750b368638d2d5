// Stand-in for System.Workflow.ComponentModel.Serialization.WorkflowMarkupSerializer (WF 3, empty in
// Mono). Workflow markup is not read or written here: both calls fail as for markup it cannot handle.
namespace System.Workflow.ComponentModel.Serialization
{
    public class WorkflowMarkupSerializer
    {
        public object Deserialize(System.Xml.XmlReader reader) =>
            throw new NotSupportedException("Workflow markup is not available in this stand-in.");

        public void Serialize(System.Xml.XmlWriter writer, object obj) =>
            throw new NotSupportedException("Workflow markup is not available in this stand-in.");
    }
}
