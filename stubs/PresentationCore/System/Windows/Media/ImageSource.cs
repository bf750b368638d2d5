// Stand-in for System.Windows.Media.ImageSource (PresentationCore, absent in Mono): the type of Image.Source, see the .csproj.
namespace System.Windows.Media
{
    public abstract class ImageSource
    {
    }
}
