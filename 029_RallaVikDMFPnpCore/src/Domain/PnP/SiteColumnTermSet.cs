/*
 * Term set name plus its upper-cased form, which SiteColumnTermGroup uses as its dictionary key.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.PnP {
    public class SiteColumnTermSet {
        //#################### Public Proeprties ####################
        public string Name { get; private set; }

        public string NameHashCode { get { return Name.ToUpper(); } }

        //#################### Constructor ####################

        public SiteColumnTermSet(string name) {
            Name = name;
        }
    }
}
