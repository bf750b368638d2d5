/*
 * Creates its Spinner child only once the control first becomes visible.
 */
namespace RallaVik.DMF.WPFExtensions.Controls
{
    public class DeferredSpinner : DeferredUserControl<Spinner>
    {
    }
}
