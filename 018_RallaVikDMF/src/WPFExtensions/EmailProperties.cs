/*
 * Holds the properties of one email item built from an XML node. The constructor reads the title,
 * itemindex, filename and body child elements and keeps the whole node. It also copies each child
 * of an optional props element into a case-insensitive dictionary, prefixing each key with "ows_".
 * The generic Values property and the explicit non-generic IOutlookItemProperties.Values both read
 * that dictionary. All other members are plain stored values with no checks, filled by callers
 * after construction.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using RallaVik.DMF.ServiceProxy;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.Extensibility.PEF;
using System.Linq;
using RallaVik.DMF.Extensibility.Email;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions
{
    public class EmailProperties : IEmailProperties, IOutlookItemProperties
    {
		private Int32 attachCount;
		private String bcc;
		private String bccAddress;
		private String cc;
		private String ccAddress;
		private String conversationId;
		private String conversationtopic;
		private String filename;
		private String firstCreated;
		private String from;
		private String fromAddress;
		private String importance;
		private String itemindex;
		private String originalAuthor;
		private String originalCreated;
		private String originalModified;
		private XmlNode propData;
		private String receivedTime;
		private String sensitivity;
		private String senton;
		private String textSample;
		private String title;
		private String to;
		private String toAddress;
		private String body;
        private IDictionary<String, String> values;

		/// <summary>
		/// Only Title, Itemindex, Filename and Body are filled by the constructor; the rest keep
		/// their defaults until a caller assigns them.
		/// </summary>
		public Int32 AttachCount { get { return attachCount; } set { attachCount = value; } }
		public String Bcc { get { return bcc; } set { bcc = value; } }
		public String BccAddress { get { return bccAddress; } set { bccAddress = value; } }
		public String Cc { get { return cc; } set { cc = value; } }
		public String CcAddress { get { return ccAddress; } set { ccAddress = value; } }
		public String ConversationId { get { return conversationId; } set { conversationId = value; } }
		public String Conversationtopic { get { return conversationtopic; } set { conversationtopic = value; } }
		public String Filename { get { return filename; } set { filename = value; } }
		public String FirstCreated { get { return firstCreated; } set { firstCreated = value; } }
		/// <summary>
		/// KeywordOutlookData reads From and To first and, when they are empty, falls back to the
		/// "OWS_FROM" and "OWS_TO" entries of Values.
		/// </summary>
		public String From { get { return from; } set { from = value; } }
		public String FromAddress { get { return fromAddress; } set { fromAddress = value; } }
		public String Importance { get { return importance; } set { importance = value; } }
		public String Itemindex { get { return itemindex; } set { itemindex = value; } }
		public String OriginalAuthor { get { return originalAuthor; } set { originalAuthor = value; } }
		public String OriginalCreated { get { return originalCreated; } set { originalCreated = value; } }
		public String OriginalModified { get { return originalModified; } set { originalModified = value; } }
		public XmlNode PropData { get { return propData; } set { propData = value; } }
		public String ReceivedTime { get { return receivedTime; } set { receivedTime = value; } }
		public String Sensitivity { get { return sensitivity; } set { sensitivity = value; } }
		public String Senton { get { return senton; } set { senton = value; } }
		public String TextSample { get { return textSample; } set { textSample = value; } }
		public String Title { get { return title; } set { title = value; } }
		public String To { get { return to; } set { to = value; } }
		public String ToAddress { get { return toAddress; } set { toAddress = value; } }
		public String Body { get { return body; } set { body = value; } }

        public IDictionary<String, String> Values
        {
            get { return values; }
            set { values = value; }
        }

        /// <summary>
        /// The getter returns a new copy, so changes to it do not reach this object. The copy uses
        /// the default case-sensitive comparer, so "OWS_FROM" no longer finds "ows_from". The copy
        /// constructor throws ArgumentNullException when values is null.
        /// </summary>
        IDictionary IOutlookItemProperties.Values
        {
            get { return new Dictionary<string, string>(this.values); }
            // Any value that is not a Dictionary<string, string>, such as a Hashtable, leaves
            // values null.
            set { this.values = value as Dictionary<string, string>; }
        }

        /// <summary>
        /// KeywordOutlookData and NormalOutlookData copy EmailProp_EntryId, EmailProp_Subject and
        /// EmailProp_FormattedFilename in their constructors, so these must be set before such an
        /// object is built; later changes are not seen there.
        /// </summary>
        private String entryId;
        /// <summary>
        /// Entry id
        /// </summary>
        public string EmailProp_EntryId
        {
            get { return entryId; }
            set
            {
                entryId = value;
            }
        }

        private String formattedFilename;
        /// <summary>
        /// Formatted filename
        /// </summary>
        public string EmailProp_FormattedFilename
        {
            get
            {
                return formattedFilename;
            }
            set
            {
                formattedFilename = value;
            }
        }

        private bool isSupportedType;
        /// <summary>
        /// Supported type
        /// </summary>
        public bool IsSupportedType
        {
            get
            {
                return isSupportedType;
            }
            set
            {
                isSupportedType = value;
            }
        }

        private bool isMessage;
        /// <summary>
        /// Determines whether message
        /// </summary>
        public bool IsMessage
        {
            get
            {
                return isMessage;
            }
            set
            {
                isMessage = value;
            }
        }
        /// <summary>
        /// Subject
        /// </summary>
        private string subject;
        /// <summary>
        /// Subject
        /// </summary>
        public string EmailProp_Subject
        {
            get
            {
                return subject;
            }
            set
            {
                subject = value;
            }
        }
        
        public EmailProperties(System.Xml.XmlNode n)
        {
            // SelectSingleNode returns null for a missing child, so each of these four elements
            // must exist or InnerText throws NullReferenceException.
            title = n.SelectSingleNode("title").InnerText;
            itemindex = n.SelectSingleNode("itemindex").InnerText;
            filename = n.SelectSingleNode("filename").InnerText;
            // Created before the props check, so Values is empty rather than null when the node
            // has no props element.
            values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            body = n.SelectSingleNode("body").InnerText;
            // Keeps the whole source node, not only the props element.
            propData = n;
            XmlNode pn = n.SelectSingleNode("props");
            if (pn == null) { return; }
            
            foreach (System.Xml.XmlNode cn in pn)
            {
                // Every child node is copied, including text or comment nodes; for example
                // <from>a</from> gives the key "ows_from" with value "a".
                string key = "ows_" + cn.Name;
                string value = cn.InnerText;
                // Add throws ArgumentException on a repeated child name, and because of the
                // comparer also on names that differ only in case, such as <To> and <to>.
                values.Add(key, value);
            };
        }
    }
}
