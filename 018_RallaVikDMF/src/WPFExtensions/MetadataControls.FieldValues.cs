using System.Collections.Generic;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions
{
    public partial class MetadataControls
    {
        private List<FieldValue> _fieldValues;

        /// <summary>How many validation errors each field value currently shows.</summary>
        public Dictionary<FieldValue, int> FieldValueErrorCount { get; private set; }
    }
}
