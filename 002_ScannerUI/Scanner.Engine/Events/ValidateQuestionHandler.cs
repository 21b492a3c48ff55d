using System.Collections.Generic;
using System.Threading.Tasks;

namespace Scanner.Engine.Events
{
    /// <summary>
    /// Asks the user whether to go on although the subjects with the given codes have no password.
    /// </summary>
    public delegate Task<bool> ValidateQuestionHandler(IEnumerable<long> subjectCodes);
}
