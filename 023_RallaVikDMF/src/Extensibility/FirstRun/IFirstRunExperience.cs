using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace RallaVik.DMF.Extensibility.FirstRun
{
    /// <summary>
    /// Defines a FirstRun experience.
    /// </summary>
    [ComVisible(true)]
    [Guid("54FC002F-2C3E-4CE6-BC3A-E21A1724F914")]
    public interface IFirstRunExperience
    {
        /// <summary>
        /// Shows the FirstRunExperience.
        /// </summary>
        void Show();

        /// <summary>
        /// Runs the FirstRunExperience asynchronously.
        /// </summary>
        Task RunAsync();

        /// <summary>
        /// Gets whether this FirstRunExperience should always be shown or not.
        /// </summary>
        bool AlwaysRun { get; }
    }
}
