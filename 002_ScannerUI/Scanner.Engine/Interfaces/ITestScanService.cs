/*
 * Declares building a test-scan statistic from a station, an exam, its scans and the mandatory
 * blank types.
 */
using System.Collections.Generic;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;
using Scanner.Engine.Dto.TestScans;

namespace Scanner.Engine.Interfaces
{
    public interface ITestScanService
    {
        TestScanStatistic GetStatistic(Station station, ExamView exam, IEnumerable<Scan> scans, BlankBarcodeType mandatoryBlanks);
    }
}
