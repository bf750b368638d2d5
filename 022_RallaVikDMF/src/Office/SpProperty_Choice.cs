/*
 * Builds the XML element for a Choice field, named after the field's internal name. When no single
 * Choice object is set, the content comes from SelectedChoices as a series of Value elements, or
 * from the typed fill-in text. Otherwise the chosen display name is written as plain text, and the
 * "(None)" choice produces an empty element that GetNil marks as nil.
 */
using System.Text;
using DMFUtilities;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Office
{
    class SpProperty_Choice : SpProperty
    {
        internal SpProperty_Choice(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {     
        }

        internal override string Xml
        {
            get
            {
                var choices = string.Empty;
                if (ChoicesExist())
                {
                    var properties =
                        fieldValue.Field.Properties;

                    // The FillInChoice value is upper-cased before the comparison, so "true" and
                    // "True" both enable fill-in text.
                    bool fillInChoice =
                        properties["FillInChoice"].ToUpperInvariant() == "TRUE";

                    // The typed-in text is used only when fill-in is allowed and no predefined
                    // choice is selected. If that text is empty, the element is left without
                    // content.
                    if (fillInChoice && fieldValue.SelectedChoices.Count == 0)
                    {
                        if (!string.IsNullOrEmpty(fieldValue.Value))
                            choices += "<Value>" + StringUtils.EscapeToXmlSafe(fieldValue.Value)
                                       + "</Value>";
                    }
                    else
                    {
                        var sb = new StringBuilder(choices);
                        foreach (var choice in fieldValue.SelectedChoices)
                        {
                            sb.Append("<Value>" + StringUtils.EscapeToXmlSafe(choice.DisplayName)
                                      + "</Value>");
                        }
                        choices = sb.ToString();
                    }
                }
                else if (fieldValue.Choice.DisplayName != "(None)")
                {
                    choices = StringUtils.EscapeToXmlSafe(
                            fieldValue.Choice.DisplayName);
                }
                return "<" + fieldValue.Field.InternalName + " xmlns='" + SourceID + "' " + GetNil() + ">" +
                       choices +
                       "</" + fieldValue.Field.InternalName + ">";
            }

        }

        /// <summary>
        /// Returns true when Choice is null, which sends Xml to the SelectedChoices branch.
        /// </summary>
        private bool ChoicesExist()
        {
            return fieldValue.Choice == null;
        }

        /// <summary>
        /// Marks the element nil only when a single Choice of "(None)" is set. Every other case
        /// defers to the base class.
        /// </summary>
        protected override string GetNil()
        {
            if (!ChoicesExist() && fieldValue.Choice.DisplayName == "(None)")
                return XsiNil;

            return base.GetNil();
        }

    }
}
