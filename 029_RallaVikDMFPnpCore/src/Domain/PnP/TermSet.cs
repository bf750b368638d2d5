/*
 * XML TermSet element with a name and an IsOpenForTermCreation flag, which defaults to false when
 * the attribute is absent.
 */
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP {
    [Serializable]
    [XmlType(TypeName = "TermSet", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
    public class TermSet {
        //#################### Public Proeprties ####################
        [XmlAttribute(AttributeName = "Name")]
        public string Name { get; set; }

        /// <summary>
        /// Upper-cased Name; it throws when Name is null.
        /// </summary>
        public string NameHashCode { get { return Name.ToUpper(); } }

        [XmlAttribute(AttributeName = "IsOpenForTermCreation")]
        public bool IsOpenForTermCreation { get; set; }
    }
}
