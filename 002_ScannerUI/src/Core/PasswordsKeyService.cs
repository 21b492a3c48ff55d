/*
 * Accepts a password only if its first two characters equal, ignoring case, the EAN() result of
 * the rest; inputs of two characters or fewer fail.
 */
using Kim.Extension;

namespace Scanner.UI.Core
{
    public class PasswordsKeyService
    {
        public bool CheckEAN(string password)
        {
            if (string.IsNullOrEmpty(password) || password.Length <= 2)
            {
                return false;
            }

            return password.Substring(2).EAN().ToUpper() == password.Substring(0, 2).ToUpper();
        }
    }
}
