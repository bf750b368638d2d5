/*
 * Shows a field's display text as a link and opens the field's value in the default browser when
 * clicked. A value starting with "/" that is not an absolute URI gets the scheme and authority of
 * the enclosing FileList's ListUri prefixed; the result must then parse as an absolute, non-file
 * URI or the click does nothing.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.CellControls;

/// <summary>
///     Interaction logic for UrlControl.xaml
/// </summary>
public partial class UrlControl
{
    public UrlControl()
    {
        InitializeComponent();
    }

    private FileItemField Field => DataContext as FileItemField;
    public string FieldDisplayValue => Field?.DisplayValue ?? string.Empty;
    public string FieldLinkValue => Field?.Value ?? string.Empty;
    public bool HasValue => !string.IsNullOrEmpty(FieldDisplayValue);

    private void Link_OnClick(object sender, RoutedEventArgs e)
    {
        if (string.IsNullOrWhiteSpace(FieldLinkValue)) return;

        var link = FieldLinkValue;
        if (link.StartsWith("/", StringComparison.OrdinalIgnoreCase) &&
            !Uri.IsWellFormedUriString(link, UriKind.Absolute))
            if (VisualHelper.TryGetParent<FileList>(this, out var fileList))
                link = fileList.ListUri?.GetLeftPart(UriPartial.Authority) + link;

        if (!Uri.TryCreate(link, UriKind.Absolute, out var uri) || uri.IsFile) return;

        OpenUrlInBrowser(link);
    }

    private void OpenUrlInBrowser(string url)
    {
        try
        {
            var ps = new ProcessStartInfo
            {
                FileName = url,
                UseShellExecute = true
            };
            var p = new Process
            {
                StartInfo = ps
            };
            // Shell execution hands the URL to the system's default handler; a launch failure is
            // written to the error trace instead of escaping the click handler.
            p.Start();
        }
        catch (Exception e)
        {
            DMFUtilities.Trace.WriteError($"Failed to open URL '{url}': {e}");
        }
    }
}
