/*
 * Reads or writes one attribute on only the first element of an XElement sequence.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Linq;

namespace Helpers
{
	[DebuggerNonUserCode]
	[EditorBrowsable(EditorBrowsableState.Never)]
	internal static class XmlAttributeHelpers
	{
		/// <summary>
		/// Returns that attribute's value from the first element. The result is null when the
		/// sequence is empty or the first element lacks the attribute.
		/// </summary>
		public static string GetFirstAttributeValue(IEnumerable<XElement> source, XName name)
		{
			foreach (XElement element in source)
			{
				return (string)element.Attribute(name);
			}
			return null;
		}

		/// <summary>
		/// Sets the attribute on the first element only; an empty sequence leaves nothing changed.
		/// </summary>
		public static void SetFirstAttributeValue(IEnumerable<XElement> source, XName name, string value)
		{
			foreach (XElement element in source)
			{
				element.SetAttributeValue(name, value);
				break;
			}
		}
	}
}
