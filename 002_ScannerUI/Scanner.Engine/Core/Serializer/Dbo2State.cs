/*
 * Holds the DBO No.2 data saved in StationState: its key, each number with its blank kind and
 * status, the print sessions and the chosen printer.
 */
using System;
using System.Collections.Generic;
using Kim.Common.Infrastructure.Enums.Common;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Core.Serializer
{
    /// <summary>
    /// The DBO No.2 key of the station, its numbers, print runs and the chosen printer.
    /// </summary>
    public class Dbo2State
    {
        public Dbo2KeyInfo Key { get; set; }

        /// <summary>
        /// Numbers and Sessions start empty, so a new state or JSON without them still has lists to
        /// add to.
        /// </summary>
        public List<Dbo2Number> Numbers { get; set; } = new List<Dbo2Number>();

        public List<PrintStatistic> Sessions { get; set; } = new List<PrintStatistic>();

        public string Printer { get; set; }
    }

    public class Dbo2Number
    {
        public string Number { get; set; }

        public BlankKind Kind { get; set; }

        public Dbo2NumberStatus Status { get; set; }

        public Guid? SessionId { get; set; }
    }

    public enum Dbo2NumberStatus
    {
        Free,
        Allotted,
        Printed,
        Success,
        Reject
    }
}
