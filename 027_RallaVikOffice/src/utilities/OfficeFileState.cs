/*
 * Snapshots an office file's read-only flag and stamps the local time whenever that flag is
 * assigned.
 */
namespace rallavik.office.utilities
{
    using System;

    internal class OfficeFileState
    {
        public DateTime LastUpdated { get; private set; }

        private bool _lastReadOnly;

        private OfficeFileState()
        {
        }

        /// <summary>
        /// The private constructor forces creation through here, and assigning LastReadOnly also
        /// sets LastUpdated to the creation time.
        /// </summary>
        public static OfficeFileState FromFile(IOfficeFile file)
        {
            return new OfficeFileState()
            {
                LastReadOnly = file.ReadOnly,
            };
        }

        public bool LastReadOnly
        {
            get
            {
                return this._lastReadOnly;
            }
            set
            {
                this._lastReadOnly = value;
                this.LastUpdated = DateTime.Now;
            }
        }
    }
}
