/*
 * Template parameter set that gives the base class a "#" key affix and sets its XmlEncode flag to
 * true. Generate_Constructed_Key wraps a name in that same affix, so "Title" becomes "#Title#".
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using System;

namespace RallaVik.DMF.PnpCore.Domain.PnP {

    public class TemplateParameters : BaseParameters {
        private const string _keyPrefixSuffix = "#";
        protected override string KeyPrefixSuffix { get; set; } = _keyPrefixSuffix;

        protected override bool XmlEncode { get; set; } = true;

        //#################### Public Methods ####################
        public static string Generate_Constructed_Key(string parameterName) { return $"{_keyPrefixSuffix}{parameterName}{_keyPrefixSuffix}"; }

        /// <summary>
        /// Throws ApplicationException when the SITECOLLECTION_BASESITETEMPLATE entry is absent,
        /// rather than returning null.
        /// </summary>
        public string Get_SiteCollection_BaseSiteTemplate() {
            if (Contains("SITECOLLECTION_BASESITETEMPLATE")) {
                return Get("SITECOLLECTION_BASESITETEMPLATE");
            }
            throw new System.ApplicationException($"{this.GetType().Name}.Get_SiteCollection_BaseSiteTemplate is missing the BaseSiteTemplate property.");
        }
    }
}
