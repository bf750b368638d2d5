// Stand-in for System.Windows.Controls.Image (PresentationFramework, absent in Mono): the type of the plug-in commands' Icon
// (IExternalItemCommandDefinition / IExternalTreeCommandDefinition) and the base of 003's DpiAwareBitmapImage they create it
// as, see the .csproj; it shows nothing.
using System.Windows.Media;

namespace System.Windows.Controls
{
    public class Image : FrameworkElement
    {
        public ImageSource Source { get; set; }
    }
}
