using System;
using System.Windows.Controls;
using Microsoft.Web.WebView2.Wpf;

namespace RallaVik.DMF.WPFExtensions.Controls
{
    /// <summary>
    /// Shows a web page (the Office Online / embedded previews) in a WebView2 that is created on
    /// the first navigation.
    /// </summary>
    public class WebViewControl : UserControl, IDisposable
    {
        private WebView2 _webView;

        public void Navigate(string url)
        {
            if (_webView == null) Content = _webView = new WebView2();
            _webView.Source = new Uri(url);
        }

        /// <summary>Shows an empty page.</summary>
        public void Clear()
        {
            if (_webView != null) _webView.Source = new Uri("about:blank");
        }

        public void Dispose()
        {
            _webView?.Dispose();
            _webView = null;
            Content = null;
        }
    }
}
