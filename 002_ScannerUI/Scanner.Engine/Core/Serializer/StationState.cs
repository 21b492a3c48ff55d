/*
 * Holds everything DataStore saves in station.json: the station, its token and certificates, DBO
 * No.2 data, exams, rooms, scans, checklists, key states and passwords.
 */
using System;
using System.Collections.Generic;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Core.Serializer
{
    /// <summary>
    /// Everything the station keeps between runs.
    /// </summary>
    public class StationState
    {
        public Station Station { get; set; }

        public Token Token { get; set; }

        public CertPackage CertPackage { get; set; }

        /// <summary>
        /// Dbo2 and the collections start initialized, so JSON lacking them still yields empty
        /// values rather than null; Station, Token and CertPackage stay null until set.
        /// </summary>
        public Dbo2State Dbo2 { get; set; } = new Dbo2State();

        public List<ExamView> Exams { get; set; } = new List<ExamView>();

        public List<Dto.Auditory> Auditories { get; set; } = new List<Dto.Auditory>();

        public List<Scan> Scans { get; set; } = new List<Scan>();

        public Dictionary<Guid, ExamCheckList> CheckLists { get; set; } = new Dictionary<Guid, ExamCheckList>();

        public Dictionary<Guid, KeyAndJournalsState> KeyStates { get; set; } = new Dictionary<Guid, KeyAndJournalsState>();

        public List<KeyPasswordDto> Passwords { get; set; } = new List<KeyPasswordDto>();
    }
}
