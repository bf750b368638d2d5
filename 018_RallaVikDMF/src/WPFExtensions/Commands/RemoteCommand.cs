using System;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    /// <summary>
    /// A command sent from another process through the local service (ExecuteCommand) to every subscribed client, which
    /// runs it on its own controls: Name is the RoutedCommand's name (a CommandNames value) in the holder class of Category.
    /// </summary>
    [DataContract]
    public class RemoteCommand
    {
        public RemoteCommand(string name, CommandCategory category, object parameter, long targetWindowHandle)
        {
            Name = name;
            Category = category;
            Parameter = parameter;
            TargetWindowHandle = targetWindowHandle;
        }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public CommandCategory Category { get; set; }

        [DataMember]
        public object Parameter { get; set; }

        /// <summary>
        /// 0: any window; else only controls in the window with this handle run the command.
        /// </summary>
        [DataMember]
        public long TargetWindowHandle { get; set; }

        public bool IsContextValid(object target, CommandCategory category)
        {
            if (category != Category)
                return false;
            if (TargetWindowHandle == 0)
                return true;
            var source = target is DependencyObject element ? PresentationSource.FromDependencyObject(element) as HwndSource : null;
            return source != null && source.Handle.ToInt64() == TargetWindowHandle;
        }

        /// <summary>
        /// Runs the command on the target when its bindings allow it; a name the category does not hold does nothing.
        /// No member names a WPF type in its signature, so the type loads and serializes where WPF is absent (the service
        /// side, tests under Mono).
        /// </summary>
        public void Execute(object target)
        {
            Type holder;
            switch (Category)
            {
                case CommandCategory.Backstage: holder = typeof(BackstageCommands); break;
                case CommandCategory.Form: holder = typeof(FormCommands); break;
                case CommandCategory.InfoBar: holder = typeof(InfoBarCommands); break;
                case CommandCategory.Item: holder = typeof(ListItemCommands); break;
                case CommandCategory.ListData: holder = typeof(ListDataCommands); break;
                case CommandCategory.Ribbon: holder = typeof(RibbonCommands); break;
                case CommandCategory.Tree: holder = typeof(TreeCommands); break;
                default: return;
            }
            foreach (FieldInfo field in holder.GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                if (field.GetValue(null) is RoutedCommand command && command.Name == Name)
                {
                    var element = target as IInputElement;
                    if (command.CanExecute(Parameter, element))
                        command.Execute(Parameter, element);
                    return;
                }
            }
        }
    }
}
