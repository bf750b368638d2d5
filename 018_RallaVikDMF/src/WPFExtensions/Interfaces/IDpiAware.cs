/*
 * Exposes the current DPI scale factor for code that sizes content by it.
 */
namespace RallaVik.DMF.WPFExtensions.Interfaces
{
    public interface IDpiAware
    {
        double CurrentDpiScale { get; }

    }
}
