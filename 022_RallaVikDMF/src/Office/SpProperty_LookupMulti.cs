using System.Linq;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Writes a multi-value lookup column: one Value element per chosen item id; the custom property keeps the
    /// column's "id;#text;#id;#text" value.
    /// </summary>
    class SpProperty_LookupMulti : SpProperty
    {
        internal SpProperty_LookupMulti(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {
        }

        internal override string Xml => string.Format("<{0} xmlns='{1}'>{2}</{0}>", fieldValue.Field.InternalName, SourceID,
            string.Concat(fieldValue.SelectedChoices.Select(choice => "<Value>" + choice.Id + "</Value>")));
    }
}
