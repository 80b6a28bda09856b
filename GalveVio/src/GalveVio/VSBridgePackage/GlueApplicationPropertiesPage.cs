using System.Drawing.Design;
using System.Runtime.InteropServices;
using System.Windows.Forms;


namespace GalveVio.VSBridgePackage
{
	/// <summary>
	/// ComVisible with a fixed Guid, so COM callers see the same class id on every build.
	/// </summary>
	[Guid("D85149B4-7F8F-4a97-B8EB-D62A2BA128AB")]
	[ComVisible(true)]
	public class GlueApplicationPropertiesPage : ApplicationPropertiesPage
	{
		// While the .NET Framework can determine the GUID, this is provided for
		// COM callers.
		public GlueApplicationPropertiesPage() : base()
        {
        }
	}
}
