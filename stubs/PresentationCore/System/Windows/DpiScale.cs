// Stand-in for System.Windows.DpiScale (PresentationCore, absent in Mono): the type in the signature of 003's
// DpiAwareBitmapImage.OnDpiChanged, which the plug-ins' command icons are, so that class loads; see the .csproj.
namespace System.Windows
{
    public readonly struct DpiScale
    {
        public DpiScale(double dpiScaleX, double dpiScaleY)
        {
            DpiScaleX = dpiScaleX;
            DpiScaleY = dpiScaleY;
        }

        public double DpiScaleX { get; }

        public double DpiScaleY { get; }

        public double PixelsPerDip => DpiScaleY;
    }
}
