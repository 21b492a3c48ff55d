namespace Scanner.Engine.Core
{
    /// <summary>
    /// The stage of the exam that a wizard step belongs to.
    /// </summary>
    public enum ExamState
    {
        Unknown,
        Tech,
        TestScanCreateSecure,
        Configuration,
        Organizator,
        OrganizatorDetail,
        Export
    }
}
