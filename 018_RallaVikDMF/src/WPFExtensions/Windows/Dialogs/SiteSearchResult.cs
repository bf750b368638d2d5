using System.ComponentModel;
using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs
{
    /// <summary>
    /// Kind of location a site search returned.
    /// </summary>
    public enum ResultType
    {
        Site,
        Web,
        SiteCollection,
        Office365Site,
        OneDriveSite,
        Library,
        List,
        Folder,
        DocSet,
        DocumentSet,
        Document
    }

    /// <summary>
    /// One location found by the site-tree search (SearchSiteTree dialog, sent by the local service).
    /// </summary>
    [DataContract]
    public class SiteSearchResult : INotifyPropertyChanged
    {
        private bool _isFavourite;

        public event PropertyChangedEventHandler PropertyChanged;

        public SiteSearchResult(string url, string title, ResultType type, bool isFavourite)
        {
            URL = url;
            Title = title;
            Type = type;
            _isFavourite = isFavourite;
        }

        [DataMember]
        public string URL { get; set; }

        [DataMember]
        public string Title { get; set; }

        [DataMember]
        public ResultType Type { get; set; }

        [DataMember]
        public bool IsFavourite
        {
            get { return _isFavourite; }
            set
            {
                _isFavourite = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsFavourite)));
            }
        }
    }
}
