/*
 * Holds the locale settings for one web URL: its locale id and its time and date-only format
 * strings, each a plain property over a private field and marked for data-contract serialization.
 * ServerCultureInfos wraps a list of these entries so the whole set can be passed or serialized as
 * one object.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RallaVik.DMF.LocalService.Utilities
{
    [Serializable]
    public class ServerCultureInfo
    {
        private string webUrl;
        private int lcid;
        private string timeFormat;
        private string dateOnlyFormat;

        [DataMember]
        public string WebUrl
        {
            get { return this.webUrl; }
            set { this.webUrl = value; }
        }

        [DataMember]
        public int Lcid
        {
            get { return this.lcid; }
            set { this.lcid = value; }
        }

        [DataMember]
        public string TimeFormat
        {
            get { return this.timeFormat; }
            set { this.timeFormat = value; }
        }

        [DataMember]
        public string DateOnlyFormat
        {
            get { return this.dateOnlyFormat; }
            set { this.dateOnlyFormat = value; }
        }
    }

    [Serializable]
    public class ServerCultureInfos
    {
        public List<ServerCultureInfo> CultureInfoList { get; set; }
    }
}
