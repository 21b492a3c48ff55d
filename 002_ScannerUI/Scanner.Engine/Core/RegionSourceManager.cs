using System.Configuration;
using System.Linq;

namespace Scanner.Engine.Core
{
    /// <summary>
    /// Reads from the configuration which regions are OGE+ regions (setting "OgePlusRegions") and
    /// which scan in the rooms (setting "ScanInAuditoryRegions"), each a comma separated list of codes.
    /// </summary>
    public static class RegionSourceManager
    {
        public static RegionSource GetSourceByRegion(int region) => new RegionSource
        {
            Region = region,
            IsOgePlus = Contains("OgePlusRegions", region),
            ScanInAuditory = Contains("ScanInAuditoryRegions", region)
        };

        private static bool Contains(string key, int region) =>
            (ConfigurationManager.AppSettings[key] ?? string.Empty).Split(',')
            .Any(c => int.TryParse(c.Trim(), out var code) && code == region);
    }
}
