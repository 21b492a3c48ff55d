/*
 * Static Prism CompositeCommands created once and shared for the whole process. Executing one runs
 * every child command registered with it. By Prism's rules it reports it can execute only when all
 * registered children can, and with no children registered it reports that it cannot. A child
 * stays referenced by the composite until it is unregistered.
 */
using Prism.Commands;

namespace Scanner.WpfUtils.Commands
{
    /// <summary>
    /// Application-wide commands: view models register their handlers, views and other view
    /// models execute them.
    /// </summary>
    public static class GlobalCommands
    {
        public static CompositeCommand ClosingAppCommand { get; } = new CompositeCommand();

        public static CompositeCommand SelectAuditoryCommand { get; } = new CompositeCommand();

        public static CompositeCommand EditAuditoryCommand { get; } = new CompositeCommand();

        public static CompositeCommand DeleteAuditoryCommand { get; } = new CompositeCommand();

        public static CompositeCommand ExportAuditoryListChangedCommand { get; } = new CompositeCommand();

        public static CompositeCommand ReviseCommand { get; } = new CompositeCommand();

        public static CompositeCommand FilterScansCommand { get; } = new CompositeCommand();

        public static CompositeCommand ShowHelpCommand { get; } = new CompositeCommand();

        public static CompositeCommand OpenTestFormFolderCommand { get; } = new CompositeCommand();
    }
}
