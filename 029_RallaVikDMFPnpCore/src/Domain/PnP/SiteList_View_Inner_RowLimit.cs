/*
 * Maps a view's RowLimit element: the Paged attribute and the element text, which Value_UInt
 * parses.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    [Serializable]
    [XmlType(TypeName = "RowLimit", Namespace = "")]
    public class SiteList_View_Inner_RowLimit
    {
        [XmlAttribute(AttributeName = "Paged")]
        public bool Paged { get; set; }

        [XmlText] public string Value { get; set; }

        /// <summary>
        /// Returns 30 for "30" and null for blank or missing text; any other text, such as "-5",
        /// throws.
        /// </summary>
        public uint? Value_UInt()
        {
            if (uint.TryParse(Value, out uint result))
            {
                return result;
            }
            else
            {
                if (string.IsNullOrWhiteSpace(Value) == false)
                {
                    throw new ApplicationException("RowLimit.Value of '" + Value + "' in PnP is invalid");
                }
            }

            return null;
        }
    }
}
