// Stand-in for the Windows Server Solutions dashboard SDK (Microsoft.WindowsServerSolutions.Administration.ObjectModel):
// a page whose content is a WPF element, and what the host calls to get that content.
using System;
using System.Windows;

namespace Microsoft.WindowsServerSolutions.Administration.ObjectModel
{
	public abstract class ControlRendererPage : MarshalByRefObject
	{
		protected ControlRendererPage(Guid id, string displayName, string description)
		{
			Id = id;
			DisplayName = displayName;
			Description = description;
		}

		public Guid Id { get; }
		public string DisplayName { get; }
		public string Description { get; }

		protected abstract ControlRendererPageContent CreateContent();

		/// <summary>What the host asks for the page's content.</summary>
		public ControlRendererPageContent GetContent() => CreateContent();
	}

	public class ControlRendererPageContent
	{
		ControlRendererPageContent(FrameworkElement element)
		{
			Element = element;
		}

		public FrameworkElement Element { get; }

		public static ControlRendererPageContent Create(FrameworkElement element) => new ControlRendererPageContent(element);
	}
}
