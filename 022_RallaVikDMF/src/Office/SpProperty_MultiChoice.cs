using System.Linq;
using DMFUtilities;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Writes a multi-choice column: one Value element per chosen choice; the custom property keeps the
    /// column's ";#A;#B;#" value.
    /// </summary>
    class SpProperty_MultiChoice : SpProperty
    {
        internal SpProperty_MultiChoice(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {
        }

        internal override string Xml => string.Format("<{0} xmlns='{1}'>{2}</{0}>", fieldValue.Field.InternalName, SourceID,
            string.Concat(fieldValue.SelectedChoices.Select(choice => "<Value>" + StringUtils.EscapeToXmlSafe(choice.DisplayName) + "</Value>")));
    }
}
