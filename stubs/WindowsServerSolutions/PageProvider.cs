// Stand-in for the Windows Server Solutions dashboard SDK (Microsoft.WindowsServerSolutions.Administration.ObjectModel):
// what a dashboard add-in overrides, and what the host calls to get its pages.
using System;
using System.Drawing;

namespace Microsoft.WindowsServerSolutions.Administration.ObjectModel
{
	public abstract class PageProvider : MarshalByRefObject
	{
		protected PageProvider(Guid id, string displayName, string description)
		{
			Id = id;
			DisplayName = displayName;
			Description = description;
		}

		public Guid Id { get; }
		public string DisplayName { get; }
		public string Description { get; }

		protected virtual Icon CreateImage() => null;

		protected abstract object CreatePages();

		/// <summary>What the host asks for the tab's icon.</summary>
		public Icon GetImage() => CreateImage();

		/// <summary>What the host asks for the tab's pages.</summary>
		public object GetPages() => CreatePages();
	}
}
