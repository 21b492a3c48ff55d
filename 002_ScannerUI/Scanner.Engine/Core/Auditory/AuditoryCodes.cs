namespace Scanner.Engine.Core.Auditory
{
    /// <summary>
    /// Codes of the rooms that every exam has.
    /// </summary>
    public static class AuditoryCodes
    {
        public const int Staff = 7777;

        public const int Test = 10000;
    }
}
