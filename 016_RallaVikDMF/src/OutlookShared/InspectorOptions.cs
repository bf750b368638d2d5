/*
 * Reads per-message inspector option flags from a custom internet header on a mail item and
 * exposes each one as a nullable boolean. FromMailItem parses the header into a name-to-bool map
 * and wraps it; without the header it returns the shared, empty Default. Each property looks up
 * its own member name through CallerMemberName, and gets null when the header does not list it.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Runtime.CompilerServices;
using RallaVik.DMF.OutlookShared.MAPI;

namespace RallaVik.DMF.OutlookShared
{
    using Outlook = Microsoft.Office.Interop.Outlook;
    public class InspectorOptions
    {
        const string InspectorOptionsHeaderName = "X-RallaVik-InspectorOptions";

        /// <summary>
        /// Filled once in the constructor and only read afterwards; keys match property names
        /// regardless of case.
        /// </summary>
        readonly ConcurrentDictionary<string, bool> _options;

        public static InspectorOptions Default { get; } = new InspectorOptions();

        public InspectorOptions() : this(Enumerable.Empty<KeyValuePair<string,bool>>())
        {}

        InspectorOptions(IEnumerable<KeyValuePair<string,bool>> options)
        {
            _options = new ConcurrentDictionary<string, bool>(options, StringComparer.OrdinalIgnoreCase);
        }

        public static InspectorOptions FromMailItem(Outlook.MailItem mailItem)
        {
            if (mailItem.TryGetInternetHeader(InspectorOptionsHeaderName, out Dictionary<string, bool> options))
                return new InspectorOptions(options);
            else
                return Default;
        }

        /// <summary>
        /// Renaming any of these properties changes the header key it reads.
        /// </summary>
        public bool? IsSaveDraftMessageEnabled=> GetOption();

        public bool? IsSendAndSaveEnabled => GetOption();

        public bool? IsInsertAttachmentEnabled => GetOption();

        public bool? IsInsertLinkEnabled => GetOption();

        public bool? IsInsertLinkToFileEnabled => GetOption();

        public bool? IsInsertLinkToLocationEnabled => GetOption();

        public bool? IsInsertPictureEnabled => GetOption();

        public bool? IsInsertTagEnabled => GetOption();

        public bool? IsSaveMessageEnabled => GetOption();

        public bool? IsSaveAttachmentsEnabled => GetOption();

        public bool? IsOpenMessageLocationEnabled => GetOption();

        public bool? IsTagAndSaveEnabled => GetOption();

        public bool? IsShowTagLocationEnabled => GetOption();

        /// <summary>
        /// The key defaults to the calling property's name, for example IsSendAndSaveEnabled. A
        /// blank key returns null instead of reaching TryGetValue, which throws on a null key.
        /// </summary>
        bool? GetOption([CallerMemberName] string key = "")
        {
            if (!string.IsNullOrWhiteSpace(key) && _options.TryGetValue(key, out bool result))
                return result;
            else
                return null;
        }
    }
}
