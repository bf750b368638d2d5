/*
 * Bundles three lists (term sets, choices and content types) into one data contract whose
 * serialized members are the private backing fields.
 */
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.SharePoint.Types;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes.DataContracts
{
    [DataContract]
    public class MetadataNavigationFields
    {
        /// <summary>
        /// The DataMember attribute sits on the private field, so serialization reads and writes
        /// the field directly and the private setter plays no part.
        /// </summary>
        [DataMember]
        List<miveRenTermSet> _TermSets;
        public List<miveRenTermSet> TermSets { get => _TermSets; private set => _TermSets = value; }

        [DataMember]
        List<miveRenChoice> _Choices;
        public List<miveRenChoice> Choices { get => _Choices; private set => _Choices = value; }

        [DataMember]
        List<miveRenContentType> _ContentTypes;
        public List<miveRenContentType> ContentTypes { get => _ContentTypes; private set => _ContentTypes = value; }

        /// <summary>
        /// Leaves all three lists null, not empty.
        /// </summary>
        public MetadataNavigationFields() { }
        /// <summary>
        /// Stores the given list references as they are, nulls included.
        /// </summary>
        public MetadataNavigationFields(List<miveRenTermSet> termsets, List<miveRenChoice> choices, List<miveRenContentType> contenttypes)
        {
            TermSets = termsets;
            Choices = choices;
            ContentTypes = contenttypes;
        }
    }
}
