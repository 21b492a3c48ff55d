using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Core
{
    /// <summary>
    /// The regions, subjects and exam dates shipped with the engine (ReferenceData.json).
    /// </summary>
    public class ReferenceData
    {
        private static readonly Lazy<ReferenceData> Data = new Lazy<ReferenceData>(() =>
        {
            using (var reader = new StreamReader(typeof(ReferenceData).Assembly.GetManifestResourceStream("Scanner.Engine.ReferenceData.json")))
                return JsonConvert.DeserializeObject<ReferenceData>(reader.ReadToEnd(), DataStore.Settings);
        });

        public static ReferenceData Current => Data.Value;

        public List<Region> Regions { get; set; }

        public List<Subject> Subjects { get; set; }

        public List<ExamDate> ExamDates { get; set; }

        /// <summary>
        /// An exam date and the codes of the subjects written on it.
        /// </summary>
        public class ExamDate
        {
            public DateTime Date { get; set; }

            public int[] Subjects { get; set; }
        }
    }
}
