using System;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// Read-mostly view of a SharePoint field schema. DefaultValue is the only settable property,
    /// and Reinitialize can change the base type after construction.
    /// </summary>
    public interface IField
    {
        #region Public Properties

        /// <summary>
        /// Gets the Field base type.
        /// </summary>
        String BaseType { get; }

        /// <summary>
        /// Gets or sets the Field default value.
        /// </summary>
        String DefaultValue { get; set; }

        /// <summary>
        /// Gets the Field description.
        /// </summary>
        String Description { get; }

        /// <summary>
        /// Gets the Field DisplayName.
        /// </summary>
        String DisplayName { get; }

        /// <summary>
        /// Gets a bool value indicating whether or not the Field enforces unique values.
        /// </summary>
        bool EnforceUniqueValues { get; }

        /// <summary>
        /// Gets a custom property by name.
        /// This method will return NULL if an invalid name is specified.
        /// </summary>
        /// <param name="propertyName">The name of the custom property to retrieve.</param>
        String GetCustomProperty(String propertyName);

        /// <summary>
        /// Gets a bool value indicating whether or not the Field is Hidden.
        /// </summary>
        bool Hidden { get; }

        /// <summary>
        /// Gets the Field ID.
        /// </summary>
        Guid Id { get; }

        /// <summary>
        /// Gets the Field InternalName.
        /// </summary>
        String InternalName { get; }

        /// <summary>
        /// Gets a bool value indicating whether or not the Field is ReadOnly.
        /// </summary>
        bool ReadOnly { get; }

        /// <summary>
        /// Reinitialzies the <see cref="Field" /> using the specified field-level
        /// information. This is primarily used for Lookup Field Schema because SharePoint
        /// does not return all of the necessary Lookup Field Schema from Site Collections
        /// outside of the Current Site Collection.
        /// </summary>
        /// <param name="baseType">The Base-Type of the Lookup in the Current Site Collection.</param>
        void Reinitialize(String baseType);

        /// <summary>
        /// Gets a bool value indicating whether or not the Field is required.
        /// </summary>
        bool Required { get; }

        /// <summary>
        /// The overridden indexer for this type.
        /// </summary>
        String this[String propertyName] { get; }

        /// <summary>
        /// Gets the Field type.
        /// </summary>
        String Type { get; }

        /// <summary>
        /// Gets a bool value indicating if the Field is shared by multiple entities.
        /// </summary>
        bool IsShared { get; }

        #endregion Public Properties
    }
}
