using System.Windows;

namespace RallaVik.DMF.CommandExtensions.View
{
    /// <inheritdoc />
    public class ChildWindow : Window
    {
    }
}
