/*
 * Tests assembly resolution of the ScannerWss61 plugin. A private static handler of
 * TabPageProvider is called through reflection with an install folder set in the registry. It
 * loads a DLL of that folder by its simple name, ignoring case and version. It returns null when
 * no file matches.
 */
using System;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using ScannerWss61;
using Xunit;

namespace Scanner.Tests
{
	public class PluginTests
	{
		/// <summary>
		/// Calls the private resolve handler with a null sender and an event argument carrying the
		/// requested name.
		/// </summary>
		static Assembly Resolve(string name) =>
			(Assembly)typeof(TabPageProvider).GetMethod("CurrentDomain_AssemblyResolve", BindingFlags.NonPublic | BindingFlags.Static)
				.Invoke(null, new object[] { null, new ResolveEventArgs(name) });

		[Fact]
		public void ResolvesAssembliesFromTheInstallFolderBySimpleNameWithoutCase()
		{
			// The folder holds a non-assembly "stubs.txt" and a real assembly copied as
			// "STUBS.DLL". Only the DLL may be loaded, whatever the case of its name.
			var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
			var stubs = typeof(Microsoft.WindowsServerSolutions.Administration.ObjectModel.PageProvider).Assembly.Location;
			File.WriteAllText(Path.Combine(folder, "stubs.txt"), "not an assembly");
			File.Copy(stubs, Path.Combine(folder, "STUBS.DLL"));
			// Writing to HKEY_LOCAL_MACHINE needs administrator rights. The finally block removes
			// the key and the folder even when an assertion fails.
			Registry.SetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\TeldeTo\\Scanner", "InstallLocation", folder);
			try
			{
				Assert.Equal(folder, TabPageProvider.InstallLocation);
				// The requested version and culture are ignored. Only the simple name picks the
				// file.
				Assert.Equal("Stubs", Resolve("stubs, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null").GetName().Name);
				// A name with no matching DLL in the folder gives null, leaving other resolvers to
				// try.
				Assert.Null(Resolve("Scanner.DashboardTab"));
			}
			finally
			{
				Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\TeldeTo");
				Directory.Delete(folder, true);
			}
		}
	}
}
