using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Core
{
    /// <summary>
    /// A file (JSON) issued for an exam of a station: an access key or a print journal.
    /// </summary>
    internal class ExamFile
    {
        public int RegionCode { get; set; }

        public int StationCode { get; set; }

        public DateTime ExamDate { get; set; }

        public int SubjectCode { get; set; }

        public string PrintStation { get; set; }

        public List<AuditoryPrint> Auditories { get; set; }

        public IEnumerable<string> Mismatches(Station station, ExamView exam)
        {
            if (RegionCode != station.Region)
                yield return "региона";
            if (StationCode != station.Ppe)
                yield return "ППЭ";
            if (ExamDate.Date != exam.ExamDate.Date)
                yield return "даты экзамена";
            if (SubjectCode != exam.Subject.Code)
                yield return "предмета";
        }

        /// <summary>
        /// The file as JSON of the type, or null when it holds none.
        /// </summary>
        public static T Read<T>(string fileName) where T : class
        {
            try
            {
                return JsonConvert.DeserializeObject<T>(File.ReadAllText(fileName), DataStore.Settings);
            }
            catch (JsonException)
            {
                return null;
            }
        }

        internal class AuditoryPrint
        {
            public int Code { get; set; }

            public int Printed { get; set; }
        }
    }
}
