using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Resources;

namespace ScannerDashboardTab.My.Resources
{
	[GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
	[DebuggerNonUserCode]
	public class ResourceUI
	{
		private static ResourceManager resourceMan;

		private static CultureInfo resourceCulture;

		internal ResourceUI()
		{
		}

		[EditorBrowsable(EditorBrowsableState.Advanced)]
		public static ResourceManager ResourceManager
		{
			get
			{
				if (object.ReferenceEquals(resourceMan, null))
				{
					resourceMan = new ResourceManager("ScannerDashboardTab.ResourceUI", typeof(ResourceUI).Assembly);
				}
				return resourceMan;
			}
		}

		[EditorBrowsable(EditorBrowsableState.Advanced)]
		public static CultureInfo Culture
		{
			get
			{
				return resourceCulture;
			}
			set
			{
				resourceCulture = value;
			}
		}

		public static string CloudTip_SyncApps
		{
			get
			{
				return ResourceManager.GetString("CloudTip_SyncApps", resourceCulture);
			}
		}
	}
}
