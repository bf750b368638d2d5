/*
 * One Where condition of a filter rule: a column name in Value, a flag saying the column must be
 * absent rather than present, and an optional calculated formula that the column must carry.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.SP;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Rule
{
    [Serializable]
    [XmlType(TypeName = "Object")]
    public class FilterCondition : CommonMerge
    {
        private string _value;

        [XmlAttribute(AttributeName = "SpType")]
        public SpType SpType { get; set; }

        [XmlAttribute(AttributeName = "Value")]
        public string Value
        {
            // Reads back uppercased, so 'Title' gives 'TITLE'; a blank or whitespace value gives
            // null.
            get
            {
                if (!string.IsNullOrWhiteSpace(_value))
                    return _value.ToUpper();
                return null;
            }
            set
            {
                _value = value;
            }
        }

        [XmlAttribute(AttributeName = "DoesNotExist")]
        public bool DoesNotExist { get; set; }

        public bool HasCalculatedFormula() => !string.IsNullOrWhiteSpace(CalculatedFormula);

        [XmlElement(ElementName = "CalculatedFormula")]
        public string CalculatedFormula { get; set; }
    }
}
