// Stand-in for System.Windows.Media.Imaging.BitmapImage (PresentationCore, absent in Mono): the icons the plug-ins' menu
// commands (032, 036) build from a pack: URI in their constructors, see the .csproj. It keeps the URI and decodes nothing: a
// blank image.
namespace System.Windows.Media.Imaging
{
    public sealed class BitmapImage : ImageSource
    {
        public Uri UriSource { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            if (UriSource == null)
                throw new InvalidOperationException("The image needs its UriSource.");
        }
    }
}
