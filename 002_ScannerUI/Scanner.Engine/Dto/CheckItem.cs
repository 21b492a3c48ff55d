using Kim.ValidationMessage.Enums;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// One line of a check result.
    /// </summary>
    public class CheckItem
    {
        public CheckRuleResult Result { get; set; }

        public string Message { get; set; }

        public string Description { get; set; }
    }
}
