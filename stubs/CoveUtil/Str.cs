// Stand-in for the maker's utility library CoveUtil: Str, text formatting.
using System;
using System.Collections.Generic;

namespace CoveUtil
{
	public static class Str
	{
		public enum TimespanForms { Short }

		/// <summary>Short form: the two largest units, e.g. "1h 5m", "2m 30s", "45s".</summary>
		public static string ToHumanTimespan(TimeSpan span, TimespanForms form)
		{
			if (span < TimeSpan.Zero) span = TimeSpan.Zero;
			var parts = new List<string>();
			if (span.Days > 0) parts.Add(span.Days + "d");
			if (span.Hours > 0 || parts.Count > 0) parts.Add(span.Hours + "h");
			if (span.Minutes > 0 || parts.Count > 0) parts.Add(span.Minutes + "m");
			parts.Add(span.Seconds + "s");
			return string.Join(" ", parts.GetRange(0, Math.Min(2, parts.Count)));
		}
	}
}
