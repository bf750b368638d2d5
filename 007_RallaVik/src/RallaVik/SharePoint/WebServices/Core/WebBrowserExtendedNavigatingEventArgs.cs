using System;
using System.ComponentModel;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Carries the target URL and frame name of a navigation, which a handler can cancel through
    /// the Cancel property inherited from CancelEventArgs.
    /// </summary>
    public class WebBrowserExtendedNavigatingEventArgs : CancelEventArgs
    {
        private string _Url;
        private string _Frame;

        public string Url
        {
            get { return _Url; }
        }

        public string Frame
        {
            get { return _Frame; }
        }

        public WebBrowserExtendedNavigatingEventArgs(String url, String frame)
        {
            _Url = url;
            _Frame = frame;
        }
    }
}
