using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using DMFUtilities;
using RallaVik.DMF.Outlook.Rules.Model;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>
    /// Asks which of a mail's existing corporate filing tags the new tag replaces: one box per tag (ticked when the
    /// user chose to select all tags), OK and Cancel.
    /// </summary>
    public class ReplaceFilingTagsDialog : Window
    {
        private readonly List<(CheckBox box, EmailFilingTag tag)> _choices;

        public ReplaceFilingTagsDialog(IEnumerable<EmailFilingTag> existingTags)
        {
            Title = "Replace filing tags";
            SizeToContent = SizeToContent.WidthAndHeight;
            bool selectAll = DMFSettings.Current.SelectAllTagsInTheConfirmExistingFilingTagsDialog.Value;
            _choices = existingTags.Select(t => (new CheckBox { Content = t.ToString(), IsChecked = selectAll, Margin = new Thickness(4) }, t)).ToList();
            var ok = new Button { Content = DMFLanguageCentre.P80_OKAccept(), IsDefault = true, Margin = new Thickness(4) };
            var cancel = new Button { Content = DMFLanguageCentre.P81_Cancel(), IsCancel = true, Margin = new Thickness(4) };
            ok.Click += (s, e) =>
            {
                Result = System.Windows.Forms.DialogResult.OK;
                TagsToReplace = _choices.Where(c => c.box.IsChecked == true).Select(c => c.tag).ToList();
                Close();
            };
            var panel = new StackPanel { Margin = new Thickness(8) };
            _choices.ForEach(c => panel.Children.Add(c.box));
            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            buttons.Children.Add(ok);
            buttons.Children.Add(cancel);
            panel.Children.Add(buttons);
            Content = panel;
        }

        public System.Windows.Forms.DialogResult Result { get; private set; } = System.Windows.Forms.DialogResult.Cancel;

        public List<EmailFilingTag> TagsToReplace { get; private set; } = new List<EmailFilingTag>();
    }
}
