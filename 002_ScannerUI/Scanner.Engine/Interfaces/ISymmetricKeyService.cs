/*
 * Declares loading an exam's access key from a file, either for a station or by password for a
 * blank set type, each giving check items, and recording whether the exam's token was checked.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Scanner.Engine.Dto;
using Scheduler.Core.Enums;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The access key of the exam materials.
    /// </summary>
    public interface ISymmetricKeyService
    {
        Task<IEnumerable<CheckItem>> LoadKeyAsync(Station station, ExamView exam, string fileName);

        Task<IEnumerable<CheckItem>> LoadKeyByPasswordAsync(ExamView exam, BlankSetType blankSetType, string fileName);

        Task SetTokenCheckedAsync(Guid examId, bool isChecked);
    }
}
