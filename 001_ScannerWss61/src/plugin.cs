/*
 * Hosts a scanner dashboard tab as an administration page, building its UI in a separate
 * application domain. CreateContent makes that domain with the plugin's folder as its base and the
 * install location, read from the registry, as its private probing path. InitDomain runs inside
 * the new domain: it hooks assembly resolution, creates the tab control, turns it into a contract
 * and stores it in domain data under SlotName. The host domain then reads that slot and turns the
 * contract back into a FrameworkElement, which CreatePages wraps in a single MainPage.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using Microsoft.WindowsServerSolutions.Administration.ObjectModel;
using System.Drawing;

namespace ScannerWss61
{
	#region MainPage
	public class MainPage : ControlRendererPage
	{
		private ControlRendererPageContent _pageContent;

		/// <summary>
		/// An OS version of exactly major 6, minor 1 selects the first title; any other version
		/// gets "SCANNER".
		/// </summary>
		public MainPage(ControlRendererPageContent pageContent)
			: base(new Guid("{A679ED59-DAFD-48BA-8B72-AC724A6A934A}"), Environment.OSVersion.Version.Major == 6 && Environment.OSVersion.Version.Minor == 1 ? "TeldeTo Scanner" : "SCANNER", ResourceUI.Description)
		{
			_pageContent = pageContent;
		}

		protected override ControlRendererPageContent CreateContent()
		{
			return _pageContent;
		}
	}
	#endregion

	#region TabPageProvider
	public class TabPageProvider : PageProvider
	{
		private const string SlotName = "Slot.{53487236-49AB-42E7-A454-5DD07EA5A6A6}";

		public TabPageProvider()
			: base(new Guid("{F115298E-41FC-4955-A001-B917628D4B87}"), Environment.OSVersion.Version.Major == 6 && Environment.OSVersion.Version.Minor == 1 ? "TeldeTo Scanner" : "SCANNER", ResourceUI.Description)
		{
		}

		/// <summary>
		/// Cache for InstallLocation; a missing registry value leaves it null, so both keys are
		/// read again on the next access.
		/// </summary>
		static string InstallLocationValue;
		public static string InstallLocation
		{
			get
			{
				if (InstallLocationValue == null)
				{
					// Check the 32-bit registry key first:
					InstallLocationValue = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\TeldeTo\\Scanner", "InstallLocation", null) as string;
				}

				if (InstallLocationValue == null)
					InstallLocationValue = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\TeldeTo\\Scanner", "InstallLocation", null) as string;

				return InstallLocationValue ?? "";
			}
		}

		protected override Icon CreateImage()
		{
			return ScannerWss61.Properties.Resources.Scanner;
		}

		static System.Reflection.Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
		{
			if (args.Name == null)
				return null;

			var sections = args.Name.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
			if (sections.Length < 1)
				return null;

			var assemblyName = sections[0];

			return ResolvePluginAssembly(assemblyName, InstallLocation);
		}

		/// <summary>
		/// Only .dll and .exe files count, compared by name without extension and ignoring case;
		/// the first match wins, and null lets normal resolution fail.
		/// </summary>
		static System.Reflection.Assembly ResolvePluginAssembly(string assemblyName, string directoryName)
		{
			var directory = new System.IO.DirectoryInfo(directoryName);
			foreach (var file in directory.EnumerateFiles())
			{
				switch (file.Extension.ToLowerInvariant())
				{
					case ".dll":
					case ".exe":
						if (System.IO.Path.GetFileNameWithoutExtension(file.Name).ToUpperInvariant() == assemblyName.ToUpperInvariant())
							return System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(directory.FullName, file.Name));
						break;
				}
			}

			return null;
		}

		static void InitDomain(string[] args)
		{
			// Hooked before CreateInstanceAndUnwrap so the tab assembly can be found in the
			// install folder.
			AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;

			var tab = (UserControl)AppDomain.CurrentDomain.CreateInstanceAndUnwrap("Scanner.DashboardTab", "ScannerDashboardTab.UI.ScannerTab");
			var tabContract = System.AddIn.Pipeline.FrameworkElementAdapters.ViewToContractAdapter(tab);

			// The contract, not the control, is stored because only the contract can be handed to
			// another domain.
			AppDomain.CurrentDomain.SetData(SlotName, tabContract);
		}

		FrameworkElement CreateContent()
		{
			// Initialize our own AppDomain
			var domainLocation = typeof(TabPageProvider).Assembly.Location;
			var domainPath = System.IO.Path.GetDirectoryName(domainLocation);

			var setup = new AppDomainSetup()
			{
				ApplicationBase = domainPath,
				PrivateBinPath = InstallLocation,
				ConfigurationFile = System.IO.Path.Combine(InstallLocation, "Scanner.UI.exe.config"),
				AppDomainInitializer = InitDomain
			};

			// CreateDomain runs InitDomain before returning, so the slot is filled by the time
			// GetData reads it.
			var domain = AppDomain.CreateDomain("Scanner.UI.Domain", null, setup);

			// Grab the tab object from the domain.	
			var tabContract = (System.AddIn.Contract.INativeHandleContract)domain.GetData(SlotName);
			var tab = System.AddIn.Pipeline.FrameworkElementAdapters.ContractToViewAdapter(tabContract);
			return tab;
		}

		protected override object CreatePages()
		{
			return new object[] 
		{
			new MainPage(ControlRendererPageContent.Create(CreateContent()))
		};
		}
	}
	#endregion
}
