using System;

namespace RallaVik.DMF.WPFExtensions.Controls.InPlaceSearch
{
    public class InPlaceSearchEventArgs : EventArgs
    {
        public InPlaceSearchEventArgs(string searchText)
        {
            SearchText = searchText;
        }

        public string SearchText { get; }
    }

    public class InPlaceSearchResultClickedEventArgs : EventArgs
    {
        public InPlaceSearchResultClickedEventArgs(string path)
        {
            Path = path;
        }

        public string Path { get; }
    }

    public class InPlaceSearchOptionsUpdatedEventArgs : EventArgs
    {
        public InPlaceSearchOptionsUpdatedEventArgs(SearchScope searchScope)
        {
            SearchScope = searchScope;
        }

        public SearchScope SearchScope { get; }
    }
}
