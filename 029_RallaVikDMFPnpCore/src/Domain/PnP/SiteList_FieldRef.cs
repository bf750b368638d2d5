/*
 * XML-mapped field reference in a list definition. Its ID text is parsed to a Guid on demand, and
 * its name gives an upper-cased key.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    [Serializable]
    public class SiteList_FieldRef
    {
        [XmlAttribute(AttributeName = "ID")]
        public string ID { get; set; }

        /// <summary>
        /// ID is parsed only when asked for, so a bad or missing ID shows up here, as an
        /// ApplicationException naming the raw value, and not during deserialisation.
        /// </summary>
        public Guid Get_Id()
        {
            if (Guid.TryParse(ID, out Guid value))
            {
                return value;
            }
            else
            {
                throw new ApplicationException("The site list FieldRef with ID of '" + ID + "' in PnP is invalid");
            }
        }

        [XmlAttribute(AttributeName = "Name")] public string Name { get; set; }

        public string Name_HashCode
        {
            get { return Name.ToUpper(); }
        }

        [XmlAttribute(AttributeName = "Hidden")]
        public bool Hidden { get; set; }

        [XmlAttribute(AttributeName = "Required")]
        public bool Required { get; set; }

        [XmlAttribute(AttributeName = "DisplayName")]
        public string DisplayName { get; set; }

        public bool Has_DisplayName()
        {
            return string.IsNullOrWhiteSpace(DisplayName) == false;
        }
    }
}
