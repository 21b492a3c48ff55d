using System;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// A key password entered for a subject of an exam date.
    /// </summary>
    public class KeyPasswordDto
    {
        public Guid Id { get; set; }

        public DateTime ExamDate { get; set; }

        public int SubjectCode { get; set; }

        public string Password { get; set; }
    }
}
