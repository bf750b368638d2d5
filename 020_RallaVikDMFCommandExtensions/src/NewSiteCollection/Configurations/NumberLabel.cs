/*
 * Binds a NumberLabel element: its visible attribute becomes Visible and its inner text becomes
 * Text.
 */
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.Configurations
{
    [System.Serializable]
    [XmlType(TypeName = "NumberLabel")]
    public class NumberLabel
    {
        [XmlAttribute(AttributeName = "visible")]
        public bool Visible { get; set; }

        [XmlText]
        public string Text { get; set; }
    }
}
