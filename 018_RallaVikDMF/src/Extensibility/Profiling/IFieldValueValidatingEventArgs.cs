using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
    /// <summary>
    /// Arguments of IFieldValue.Validating: handlers set IsValid and Message.
    /// </summary>
    [ComVisible(true)]
    [Guid("1EC0931C-297E-49EF-8347-8ECC2A2C5760")]
    public interface IFieldValueValidatingEventArgs
    {
        bool IsValid { get; set; }

        string Message { get; set; }
    }

    [ComVisible(true)]
    [Guid("A3BF21F3-10F0-4C70-9951-C9332ECA66CF")]
    public delegate void FieldValueValidatingEventHandler(object sender, IFieldValueValidatingEventArgs e);
}
