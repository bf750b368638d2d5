// Stand-in for System.Windows.ResourceDictionary (PresentationFramework, absent in Mono): type of the translation fields of
// DMFApplication (_strings) and DMFUtilities.DMFLanguageCentre (s_translations), so those classes load; see the .csproj.
namespace System.Windows
{
    public class ResourceDictionary
    {
    }
}
