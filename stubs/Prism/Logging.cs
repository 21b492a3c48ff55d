// Stand-in for Prism 7.2 (Prism.Core) logging: the logger facade, written to the trace listeners.
using System.Diagnostics;

namespace Prism.Logging
{
    public enum Category
    {
        Debug,
        Exception,
        Info,
        Warn
    }

    public enum Priority
    {
        None,
        High,
        Medium,
        Low
    }

    public interface ILoggerFacade
    {
        void Log(string message, Category category, Priority priority);
    }

    public class TextLogger : ILoggerFacade
    {
        public void Log(string message, Category category, Priority priority) =>
            Trace.WriteLine($"{category.ToString().ToUpper()}: {message}. Priority: {priority}.");
    }
}
