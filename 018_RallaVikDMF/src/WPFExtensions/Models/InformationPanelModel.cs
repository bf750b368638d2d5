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

        public string Title { get; }

        public string Message { get; }

        public string ButtonText { get; }

        public ICommand Command { get; }

        public object CommandParameter { get; }

    }
}
