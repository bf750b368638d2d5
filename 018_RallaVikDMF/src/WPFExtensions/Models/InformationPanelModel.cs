using System;
using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.Controls
{
    /// <summary>
    /// What the information bar shows: a title and message, and optionally one action button
    /// bound to a command with its parameter.
    /// </summary>
    public class InformationPanelModel
    {
        public InformationPanelModel(string title, string message)
        {
            Title = title;
            Message = message;
        }

        public InformationPanelModel(string title, string message, string buttonText, ICommand command, object commandParameter)
            : this(title, message)
        {
            ButtonText = buttonText;
            Command = command;
            CommandParameter = commandParameter;
        }

        /// <summary>The button's command gets the target with the action that retries after it (InformationPanelCommandParameter).</summary>
        public InformationPanelModel(string title, string message, string buttonText, ICommand command, object target, Action retryDelegate)
            : this(title, message, buttonText, command, new InformationPanelCommandParameter { Target = target, retryDelegate = retryDelegate })
        {
        }

        public string Title { get; }

        public string Message { get; }

        public string ButtonText { get; }

        public ICommand Command { get; }

        public object CommandParameter { get; }

    }

    /// <summary>The parameter of an information bar button: what it acts on, and what to run again after it.</summary>
    public class InformationPanelCommandParameter
    {
        public object Target { get; set; }

        public Action retryDelegate { get; set; }
    }
}
