using System.Windows.Controls;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.Base
{
    /// <summary>
    /// A look-ahead picker for its DataContext (an ILookAheadViewModel): the search box with its matches and the picked
    /// items; Click runs the view model's button action (a search for the text typed so far).
    /// </summary>
    public class LookAheadActionButton : UserControl
    {
        public LookAheadActionButton()
        {
            Content = new PeoplePicker();
        }

        public void Click() => (DataContext as ILookAheadViewModel)?.ExecuteButtonAction(this);
    }
}
