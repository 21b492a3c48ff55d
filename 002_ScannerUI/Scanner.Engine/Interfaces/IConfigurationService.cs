/*
 * Station-wide settings: encryption type, exam type, and a ScanInAuditory switch looked up by
 * region.
 */
using Kim.Common.Configurations;
using Scheduler.Core.Enums;

namespace Scanner.Engine.Interfaces
{
    public interface IConfigurationService
    {
        EncryptionType EncryptionType { get; }

        ExamType ExamType { get; }

        bool ScanInAuditory(int region);
    }
}
