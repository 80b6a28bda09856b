// Stand-in for Microsoft.VisualStudio.Package.ApplicationPropertiesPage (Visual Studio's project
// system, not served): the base of the application property page.
namespace Microsoft.VisualStudio.Package
{
    public class ApplicationPropertiesPage
    {
    }
}
