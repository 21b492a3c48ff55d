using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    public interface IHelpService
    {
        /// <summary>
        /// isStaff selects the help for the staff room.
        /// </summary>
        string GetHelp(Subject subject, bool isStaff);
    }
}
