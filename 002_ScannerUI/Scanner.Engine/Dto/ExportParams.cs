/*
 * Everything one export call needs: target path, station, exam, its rooms and a native handle.
 */
using System;
using System.Collections.Generic;

namespace Scanner.Engine.Dto
{
    public class ExportParams
    {
        public string Path { get; set; }

        public Station Station { get; set; }

        public ExamView Exam { get; set; }

        public List<Auditory> Auditories { get; set; }

        public IntPtr Handle { get; set; }
    }
}
