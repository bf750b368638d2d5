using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Writes a business data (BDC) column: the text of the chosen entity, else the typed value.
    /// </summary>
    class SpProperty_BusinessData : SpProperty
    {
        internal SpProperty_BusinessData(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {
        }

        protected override string Text => fieldValue.SelectedBDCValue?.Text ?? fieldValue.Value;
    }
}
