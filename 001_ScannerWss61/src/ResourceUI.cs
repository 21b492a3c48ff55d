/*
 * Supplies localized UI strings from this assembly's ResourceUI resources; the manager is built on
 * first access, and a null Culture lets lookups use the current UI culture.
 */
using System.Globalization;
using System.Resources;

namespace ScannerWss61
{
	public static class ResourceUI
	{
		private static ResourceManager resourceMan;

		public static ResourceManager ResourceManager
		{
			get
			{
				if (object.ReferenceEquals(resourceMan, null))
				{
					resourceMan = new ResourceManager("ScannerWss61.ResourceUI", typeof(ResourceUI).Assembly);
				}
				return resourceMan;
			}
		}

		public static CultureInfo Culture { get; set; }

		public static string Description
		{
			get
			{
				return ResourceManager.GetString("Description", Culture);
			}
		}
	}
}
