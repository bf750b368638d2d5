// Stand-in for System.Windows.Controls.ValidationError (PresentationFramework, absent in Mono): the item type of 032's
// ItemPropertiesViewModel.ValidationErrors, so the new-subscription view-model loads; see the .csproj.
namespace System.Windows.Controls
{
    public class ValidationError
    {
    }
}
