/*
 * Declares a COM-visible field value tied to an ISPField, its list and list items. It exposes
 * display and raw values and the selected choices or people. Changes are signalled through
 * INotifyPropertyChanged plus the Submitted and Validating events.
 */
using System.ComponentModel;
using System.Runtime.InteropServices;
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.Extensibility.Profiling
{
    [ComVisible(true)]
    [Guid("83921D5A-2080-4D7F-AADF-3A7A03F68209")]
    public interface IFieldValue : INotifyPropertyChanged
    {
        ISPField Field { get; }

        bool Changed { get; }

        IFieldChoiceValue Choice { get; }

        string DisplayValue { get; set; }

        ISPList List { get; }

        ISPListItem ListItem { get; }

        ISPListItem ExistingListItem { get; }

        IEnumerable<IFieldChoiceValue> SelectedChoices { get; }

        IEnumerable<ISPPrincipal> SelectedPeople { get; }

        /// <summary>
        /// Value has only a getter, so DisplayValue is the only value writable through this
        /// interface.
        /// </summary>
        string Value { get; }

        void ApplyLibraryDefault();

        IFieldValue Clone();

        void InitValue();

        event EventHandler Submitted;

        event FieldValueValidatingEventHandler Validating;
    }
}
