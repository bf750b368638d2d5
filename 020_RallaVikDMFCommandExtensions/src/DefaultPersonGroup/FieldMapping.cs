/*
 * Holds a source and a destination field name as a pair that cannot change after the internal
 * constructor sets it.
 */
namespace RallaVik.DMF.CommandExtensions.DefaultPersonGroup
{
    using System.ComponentModel.Composition;
    using Microsoft.SharePoint.Client;
    using RallaVik.DMF;

    class FieldMapping
    {
        internal string SourceField { get; }
        internal string DestinationField { get; }
        /// <summary>
        /// Stores both strings as given, without checking them, so null or empty names are kept.
        /// </summary>
        internal FieldMapping(string sourceField, string destinationField)
        {
            SourceField = sourceField;
            DestinationField = destinationField;
        }
    }
}
