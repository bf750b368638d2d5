/*
 * Describes one field's value as bound to a field, its list and list item, both as display text
 * and as selected choices or people. Because it extends INotifyPropertyChanged it can raise change
 * notifications, and it raises Validating and Submitted events around a value's check and
 * submission. A Validating handler gets an args object and passes back its verdict by setting that
 * object's members.
 */
namespace RallaVik.DMF.Extensibility.Profiling
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Runtime.InteropServices;
    
    [ComImport, Guid("2D18A7E6-C6F7-487F-ADD4-0FD335E41B44"), TypeIdentifier]
    public interface IFieldChoiceValue
    {
        string DisplayName { get; }

        string Id { get; }
    }

    [ComImport, Guid("83921D5A-2080-4D7F-AADF-3A7A03F68209"), TypeIdentifier]
    public interface IFieldValue : INotifyPropertyChanged
    {
        bool Changed { get; }

        IFieldChoiceValue Choice { get; }

        /// <summary>
        /// DisplayValue is the one settable member, so it is the only way to change a value through
        /// this interface.
        /// </summary>
        string DisplayValue { get; set; }

        ISPField Field { get; }

        ISPList List { get; }

        ISPListItem ListItem { get; }

        ISPListItem ExistingListItem { get; }

        IEnumerable<IFieldChoiceValue> SelectedChoices { get; }

        IEnumerable<ISPPrincipal> SelectedPeople { get; }

        string Value { get; }

        void ApplyLibraryDefault();

        IFieldValue Clone();

        void InitValue();

        event EventHandler Submitted;

        event FieldValueValidatingEventHandler Validating;
    }

    [ComImport, Guid("1EC0931C-297E-49EF-8347-8ECC2A2C5760"), TypeIdentifier]
    public interface IFieldValueValidatingEventArgs
    {
        /// <summary>
        /// Both members are settable so a Validating handler writes its result onto the shared args
        /// object.
        /// </summary>
        bool IsValid { get; set; }

        string Message { get; set; }
    }

    /// <summary>
    /// This delegate names its TypeIdentifier scope and full type name explicitly, which type
    /// equivalence uses to match it.
    /// </summary>
    [TypeIdentifier("58ec1461-2129-4db5-8690-9b4d2f63a537", "RallaVik.DMF.Extensibility.Profiling.FieldValueValidatingEventHandler"), Guid("A3BF21F3-10F0-4C70-9951-C9332ECA66CF")]
    public delegate void FieldValueValidatingEventHandler(object sender, IFieldValueValidatingEventArgs e);
}
