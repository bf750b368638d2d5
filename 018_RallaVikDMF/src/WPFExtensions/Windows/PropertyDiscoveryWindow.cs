using System.Linq;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Shows a PropertyDiscovery with OK and Cancel. OK is taken only when the values are valid
    /// (FieldValueValidator, no control errors); any other close cancels the prompter.
    /// </summary>
    public class PropertyDiscoveryWindow : ChildWindow
    {
        private bool _accepted;

        public PropertyDiscoveryWindow(PropertyDiscovery propertyDiscovery, OutlookFileType fileType)
        {
            PropertyDiscovery = propertyDiscovery;
            Title = string.IsNullOrEmpty(propertyDiscovery.FileName) ? DMFUtilities.DMFLanguageCentre._Properties() : propertyDiscovery.FileName;
            Width = 480;
            Height = 560;

            var ok = new Button { Content = DMFUtilities.DMFLanguageCentre.P80_OKAccept(), IsDefault = true, MinWidth = 80, Margin = new Thickness(0, 0, 6, 0) };
            var cancel = new Button { Content = DMFUtilities.DMFLanguageCentre.P81_Cancel(), IsCancel = true, MinWidth = 80 };
            ok.Click += (s, e) => Accept();
            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 8, 0, 0) };
            buttons.Children.Add(ok);
            buttons.Children.Add(cancel);
            var panel = new DockPanel { Margin = new Thickness(10) };
            DockPanel.SetDock(buttons, Dock.Bottom);
            panel.Children.Add(buttons);
            panel.Children.Add(propertyDiscovery);
            Content = panel;
            Closed += (s, e) =>
            {
                PropertyDiscovery.metadataPrompter.SetCancelled(!_accepted);
                // Released so that a retry can show the same control in a new window.
                panel.Children.Remove(propertyDiscovery);
            };
        }

        public PropertyDiscovery PropertyDiscovery { get; }

        private void Accept()
        {
            var result = FieldValueValidator.Validate(PropertyDiscovery.FieldValues, PropertyDiscovery.metadataPrompter.DestinationUrl, PropertyDiscovery.metadataPrompter.Server);
            if (!result.Valid || PropertyDiscovery.HasInvalidValues)
            {
                var invalid = result.InvalidValues.FirstOrDefault();
                if (invalid != null)
                    PropertyDiscovery.FocusField(invalid.Field);
                return;
            }
            _accepted = true;
            DialogResult = true;
        }
    }
}
