/*
 * Builds DBO No.2 blank PDFs as byte arrays; the station is set once through SetStationInfo, not
 * passed to each build call.
 */
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums.Common;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The DBO No.2 blanks as PDF.
    /// </summary>
    public interface ICreateDboService
    {
        void SetStationInfo(Station station);

        byte[] CreateTestDbo2(BlankKind blankKind);

        Task<byte[]> CreateDbo2(BlankKind blankKind, bool notStandardWave, string[] numbers);
    }
}
