/*
 * Builds a VersionUpdateClient that describes this app and points its purchase, download, support
 * and account links at a host. The host is chosen from registry flags. The host is looked up again
 * for each URL, so a registry change between lookups would give the links different hosts.
 */
using System;
using System.Reflection;
using Microsoft.Win32;
using Scanner;

namespace Licensing
{
	internal sealed class LicenseLinks
	{
		/// <summary>
		/// A non-zero LocalHost value under the license key in HKLM wins, then a non-zero BetaHost
		/// value. Otherwise, or when the key is missing or any exception is thrown while reading,
		/// the default host is used.
		/// </summary>
		private static string Host
		{
			get
			{
				try
				{
					RegistryKey registryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\StableBit\\License", false);
					int? num = (int?)(registryKey == null ? null : registryKey.GetValue("LocalHost", 0));
					if (num.HasValue && num.GetValueOrDefault() != 0)
					{
						return "cloud-local.vendor.example:4443";
					}
					RegistryKey registryKey2 = Registry.LocalMachine.OpenSubKey("SOFTWARE\\StableBit\\License", false);
					int? num2 = (int?)(registryKey2 == null ? null : registryKey2.GetValue("BetaHost", 0));
					if (num2.HasValue && num2.GetValueOrDefault() != 0)
					{
						return "beta.vendor.example";
					}
				}
				catch (Exception)
				{
				}
				return "vendor.example";
			}
		}

		/// <summary>
		/// The version comes from the executing assembly, and each URL is formed as https plus the
		/// host plus a fixed path.
		/// </summary>
		public static VersionUpdateClient Create()
		{
			return new VersionUpdateClient
			{
				AppName = "Disk Scanner",
				AppVersion = Assembly.GetExecutingAssembly().GetName().Version,
				AppSummary = "An advanced hard disk surface scanner, monitor and more.",
				Type = VersionUpdateClient.VersionUpdateClientType.Scanner,
				ProductUpgradeUrl = new Uri("https://" + Host + "/buy/scanner"),
				DownloadUrl = new Uri("https://" + Host + "/license"),
				SupportUrl = new Uri("https://" + Host + "/support/scanner"),
				ManageMyAccountUrl = new Uri("https://" + Host + "/license/scanner")
			};
		}

		public LicenseLinks()
		{
		}
	}
}
