// Stand-in for Prism 7.2 (Prism.Core) commands: a CompositeCommand runs every command registered in it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;

namespace Prism.Commands
{
    /// <summary>
    /// Lacks Prism's CompositeCommand(bool) constructor, so commands that are IActiveAware and
    /// inactive are never skipped.
    /// </summary>
    public class CompositeCommand : ICommand
    {
        private readonly List<ICommand> _commands = new List<ICommand>();

        public event EventHandler CanExecuteChanged;

        public IList<ICommand> RegisteredCommands
        {
            get { lock (_commands) return _commands.ToList(); }
        }

        public virtual void RegisterCommand(ICommand command)
        {
            if (command == this)
                throw new ArgumentException("A CompositeCommand cannot be registered in itself.");
            lock (_commands)
            {
                if (_commands.Contains(command))
                    throw new InvalidOperationException("The command is already registered.");
                _commands.Add(command);
            }
            command.CanExecuteChanged += OnChildCanExecuteChanged;
            OnCanExecuteChanged();
        }

        public virtual void UnregisterCommand(ICommand command)
        {
            bool removed;
            lock (_commands)
                removed = _commands.Remove(command);
            if (!removed)
                return;
            command.CanExecuteChanged -= OnChildCanExecuteChanged;
            OnCanExecuteChanged();
        }

        /// <summary>True when at least one command is registered and every one can execute.</summary>
        public virtual bool CanExecute(object parameter)
        {
            var commands = RegisteredCommands;
            return commands.Count > 0 && commands.All(c => c.CanExecute(parameter));
        }

        public virtual void Execute(object parameter)
        {
            foreach (var command in RegisteredCommands)
                command.Execute(parameter);
        }

        /// <summary>
        /// Raised on the calling thread; Prism posts it to the synchronization context of the
        /// thread that created the command.
        /// </summary>
        protected virtual void OnCanExecuteChanged() => CanExecuteChanged?.Invoke(this, EventArgs.Empty);

        private void OnChildCanExecuteChanged(object sender, EventArgs e) => OnCanExecuteChanged();
    }
}
