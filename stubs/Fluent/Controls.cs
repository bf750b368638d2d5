// Stand-in for the Fluent.Ribbon controls the parts use (Fluent.Ribbon is not served): each is the WPF control
// it derives from in the real library, without the ribbon extras (headers, icons, quick access).
namespace Fluent
{
    public class TextBox : System.Windows.Controls.TextBox
    {
    }

    public class ComboBox : System.Windows.Controls.ComboBox
    {
    }

    public class MenuItem : System.Windows.Controls.MenuItem
    {
    }
}
