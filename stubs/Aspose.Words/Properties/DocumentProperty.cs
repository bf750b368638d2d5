// Stand-in for Aspose.Words.Properties.DocumentProperty (Aspose.Words is not to be used).
namespace Aspose.Words.Properties
{
    public class DocumentProperty
    {
        internal DocumentProperty(string name, object value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; }
        public object Value { get; }
    }
}
