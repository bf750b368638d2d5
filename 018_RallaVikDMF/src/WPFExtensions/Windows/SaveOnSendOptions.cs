namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>How a save dialog shown while sending ended: None = a location was chosen (or the dialog was not for sending).</summary>
    public enum SaveOnSendOptions
    {
        None,
        Cancel,
        DoNotSave,
    }
}
