using System;
using Microsoft.Office.Core;

namespace rallavik.office.utilities
{
    /// <summary>
    /// The public surface of an <see cref="OfficeFile"/> that the collections, behaviours and add-ins work with.
    /// </summary>
    public interface IOfficeFile : IDisposable
    {
        dynamic File { get; set; }

        OfficeApplication OfficeApplication { get; }

        string Name { get; }

        string FullName { get; }

        bool ReadOnly { get; }

        bool Saved { get; set; }

        bool MonitorEditMode { get; set; }

        DocumentProperties BuiltInDocumentProperties { get; }

        DocumentProperties CustomDocumentProperties { get; }

        ServerProperties ServerProperties { get; }

        bool IsCheckedOut();

        void CheckOut();

        void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type, bool closeDocument);
    }
}
