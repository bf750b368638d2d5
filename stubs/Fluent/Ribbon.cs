// Stand-in for Fluent.Ribbon's Ribbon and Backstage (Fluent.Ribbon is not served): the ribbon shows its Menu (the
// backstage), the backstage is a "File" expander around its content. No tabs, key tips or quick access.
using System.Windows;
using System.Windows.Controls;

namespace Fluent
{
    public class Ribbon : ContentControl
    {
        public UIElement Menu
        {
            get => Content as UIElement;
            set => Content = value;
        }
    }

    public class Backstage : Expander
    {
        public Backstage()
        {
            Header = "File";
        }
    }
}
