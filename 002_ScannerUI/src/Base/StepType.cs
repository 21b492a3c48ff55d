namespace Scanner.UI.Base
{
    /// <summary>
    /// Who works at a step: the technician preparing the station or the organizer of the exam.
    /// </summary>
    public enum StepType
    {
        Tech,
        Organizator
    }
}
