/*
 * Each read of Scanner builds a new Icon from the embedded icon resource stream.
 */
using System.Drawing;

namespace ScannerWss61.Properties
{
	internal static class Resources
	{
		internal static Icon Scanner
		{
			get
			{
				using (var stream = typeof(Resources).Assembly.GetManifestResourceStream("ScannerWss61.Properties.Scanner.ico"))
					return new Icon(stream);
			}
		}
	}
}
