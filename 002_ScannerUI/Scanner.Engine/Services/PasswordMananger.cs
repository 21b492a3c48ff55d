using System.Configuration;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The technician password, the setting "TechnicianPassword"; with no setting none is right.
    /// </summary>
    public static class PasswordMananger
    {
        public static bool CheckPassword(string password)
        {
            var expected = ConfigurationManager.AppSettings["TechnicianPassword"];
            return !string.IsNullOrEmpty(expected) && password == expected;
        }
    }
}
