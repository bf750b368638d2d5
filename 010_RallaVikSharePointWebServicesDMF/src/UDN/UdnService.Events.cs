#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.DMF.UDN {
    using System.ComponentModel;

    public delegate void EnsureLocationForDocumentIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void UpdateLocationForIdCompletedEventHandler(object sender, AsyncCompletedEventArgs e);
    public delegate void GetInfoCompletedEventHandler(object sender, GetInfoCompletedEventArgs e);
    public delegate void GetVersionCompletedEventHandler(object sender, GetVersionCompletedEventArgs e);

    public partial class GetInfoCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal GetInfoCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public System.Xml.XmlElement Result { get { this.RaiseExceptionIfNecessary(); return ((System.Xml.XmlElement)(this.results[0])); } }
    }

    public partial class GetVersionCompletedEventArgs : AsyncCompletedEventArgs {
        private object[] results;
        internal GetVersionCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) { this.results = results; }
        public string Result { get { this.RaiseExceptionIfNecessary(); return ((string)(this.results[0])); } }
    }
}

#pragma warning restore 1591
