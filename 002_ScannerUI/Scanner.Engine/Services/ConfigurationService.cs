/*
 * Exposes two app settings as enums and, per region, whether scanning happens in the room, taken
 * from RegionSourceManager.
 */
using System;
using System.Configuration;
using Kim.Common.Configurations;
using Scanner.Engine.Core;
using Scanner.Engine.Interfaces;
using Scheduler.Core.Enums;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Reads the settings "EncryptionType" and "ExamType"; a missing setting gives the first value.
    /// </summary>
    public class ConfigurationService : IConfigurationService
    {
        public EncryptionType EncryptionType => Read<EncryptionType>("EncryptionType");

        public ExamType ExamType => Read<ExamType>("ExamType");

        public bool ScanInAuditory(int region) => RegionSourceManager.GetSourceByRegion(region).ScanInAuditory;

        private static T Read<T>(string key) where T : struct
        {
            var value = ConfigurationManager.AppSettings[key];
            // Parsing ignores case; an unknown non-empty value makes Enum.Parse throw, while an
            // empty or missing one gives default(T), the enum's zero value.
            return string.IsNullOrEmpty(value) ? default(T) : (T)Enum.Parse(typeof(T), value, true);
        }
    }
}
