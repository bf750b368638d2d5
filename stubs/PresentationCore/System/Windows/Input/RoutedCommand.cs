// Stand-in for System.Windows.Input.RoutedCommand, RoutedUICommand, InputGesture(Collection) and CommandManager
// (PresentationCore, absent in Mono): the base classes of the plug-ins' menu commands (020, 032, 036) and the members they
// use, see the .csproj. A command is executed on its target element only (there is no element tree): the target's
// command bindings for it are asked CanExecute, then run, as WPF does when a menu item with a CommandTarget is clicked.
using System.Collections.ObjectModel;
using System.Linq;

namespace System.Windows.Input
{
    public class RoutedCommand : ICommand
    {
        public RoutedCommand()
        {
            Name = string.Empty;
        }

        public RoutedCommand(string name, Type ownerType)
            : this(name, ownerType, null)
        {
        }

        public RoutedCommand(string name, Type ownerType, InputGestureCollection inputGestures)
        {
            if (string.IsNullOrEmpty(name))
                throw new ArgumentException("The command needs a name.", nameof(name));
            Name = name;
            OwnerType = ownerType ?? throw new ArgumentNullException(nameof(ownerType));
            _inputGestures = inputGestures;
        }

        private InputGestureCollection _inputGestures;

        public string Name { get; }

        public Type OwnerType { get; }

        public InputGestureCollection InputGestures => _inputGestures ?? (_inputGestures = new InputGestureCollection());

        public event EventHandler CanExecuteChanged
        {
            add { }
            remove { }
        }

        public bool CanExecute(object parameter, IInputElement target) => Route(parameter, target, false);

        public void Execute(object parameter, IInputElement target) => Route(parameter, target, true);

        bool ICommand.CanExecute(object parameter) => false;

        void ICommand.Execute(object parameter)
        {
        }

        /// <summary>The first binding of this command on the target decides (CanExecute) and, when executing, runs.</summary>
        private bool Route(object parameter, IInputElement target, bool execute)
        {
            if (target == null)
                return false;
            if (!(target is UIElement element))
                throw new InvalidOperationException("The command target must be a UIElement.");
            var binding = element.CommandBindings.Cast<CommandBinding>().FirstOrDefault(b => b.Command == this);
            if (binding == null)
                return false;
            var canExecute = new CanExecuteRoutedEventArgs(this, parameter) { Source = target };
            binding.OnCanExecute(target, canExecute);
            if (canExecute.CanExecute && execute)
                binding.OnExecuted(target, new ExecutedRoutedEventArgs(this, parameter) { Source = target });
            return canExecute.CanExecute;
        }
    }

    public class RoutedUICommand : RoutedCommand
    {
        public RoutedUICommand()
        {
            Text = string.Empty;
        }

        public RoutedUICommand(string text, string name, Type ownerType)
            : this(text, name, ownerType, null)
        {
        }

        public RoutedUICommand(string text, string name, Type ownerType, InputGestureCollection inputGestures)
            : base(name, ownerType, inputGestures)
        {
            Text = text ?? throw new ArgumentNullException(nameof(text));
        }

        public string Text { get; set; }
    }

    public abstract class InputGesture
    {
    }

    public sealed class InputGestureCollection : Collection<InputGesture>
    {
    }

    public static class CommandManager
    {
        /// <summary>Asks the menus to query their commands' CanExecute again; with no menus here, there is no one to ask.</summary>
        public static void InvalidateRequerySuggested()
        {
        }
    }
}
