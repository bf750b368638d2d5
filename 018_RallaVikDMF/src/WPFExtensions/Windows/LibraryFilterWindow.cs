using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// The key filters of a library (its metadata navigation settings): one editor per key filter
    /// field (choice, number, date), filled with the values the filter has now. Controls holds the
    /// key filters after OK.
    /// </summary>
    public class LibraryFilterWindow : ChildWindow
    {
        public LibraryFilterWindow(SPListFilter filter, TreeItemVM selectedTreeItem)
        {
            Title = Application.Current?.Resources["_DMF_P4_Filter"]?.ToString() ?? selectedTreeItem?.Name;
            Width = 360;
            SizeToContent = SizeToContent.Height;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;

            Controls = LoadKeyFilters(filter);

            var ok = new Button { Content = Application.Current?.Resources["_DMF_OK"] ?? "OK", MinWidth = 75, IsDefault = true, Margin = new Thickness(0, 0, 6, 0) };
            ok.Click += (s, e) => DialogResult = true;
            var cancel = new Button { Content = Application.Current?.Resources["_DMF_Cancel"] ?? "Cancel", MinWidth = 75, IsCancel = true };
            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 8, 0, 0) };
            buttons.Children.Add(ok);
            buttons.Children.Add(cancel);

            var panel = new DockPanel { Margin = new Thickness(10) };
            DockPanel.SetDock(buttons, Dock.Bottom);
            panel.Children.Add(buttons);
            panel.Children.Add(new KeyFilterUI { DataContext = Controls, MaxHeight = 400 });
            Content = panel;
        }

        public List<KeyFilterControlDefinition> Controls { get; }

        private static List<KeyFilterControlDefinition> LoadKeyFilters(SPListFilter filter)
        {
            var keyFilters = new List<KeyFilterControlDefinition>();
            XmlNode settings = null;
            try
            {
                var client = new DMFServiceClient(filter.ListUrl, DMFUtilities.ServerCollection.Current[filter.WebAppUrl]);
                settings = client.GetMetadataNavigationNodesFromURL(filter.ListUrl, filter.ListId.ToString());
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }

            if (settings == null)
            {
                return keyFilters;
            }

            foreach (XmlElement metadataField in settings.SelectNodes("//KeyFilters/MetadataField").OfType<XmlElement>())
            {
                if (!(metadataField.SelectSingleNode("fielddef/Field") is XmlElement field))
                {
                    continue;
                }

                string id = metadataField.GetAttribute("FieldID");
                string internalName = field.GetAttribute("StaticName");
                string name = field.GetAttribute("Name");
                string displayName = field.GetAttribute("DisplayName");
                string current = CurrentValue(filter.KeyFilters, name);
                switch (field.GetAttribute("Type"))
                {
                    case "Choice":
                    case "MultiChoice":
                        var choices = new SerializableDictionary<string, string>();
                        foreach (XmlNode choice in field.SelectNodes(".//CHOICE"))
                        {
                            if (!choices.ContainsKey(choice.InnerText))
                                choices.Add(choice.InnerText, choice.InnerText);
                        }

                        keyFilters.Add(new ChoiceFilter(id, internalName, displayName, name, choices, current));
                        break;
                    case "Number":
                    case "Currency":
                        keyFilters.Add(new NumberFilter(id, internalName, displayName, name, current));
                        break;
                    case "DateTime":
                        keyFilters.Add(new DateTimeFilter(id, internalName, displayName, name, current));
                        break;
                }
            }

            return keyFilters;
        }

        private static string CurrentValue(IEnumerable<KeyFilterControlDefinition> keyFilters, string name)
        {
            switch (keyFilters?.FirstOrDefault(k => k.Name == name))
            {
                case ChoiceFilter choice:
                    return choice.SelectedChoice;
                case NumberFilter number:
                    return number.SelectedNumber;
                case DateTimeFilter date:
                    return date.SelectedDateTime;
                default:
                    return null;
            }
        }
    }
}
