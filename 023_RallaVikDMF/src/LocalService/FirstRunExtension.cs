/*
 * Wraps a first-run experience so that members missing from a loaded implementation fall back
 * instead of failing: RunAsync falls back to the synchronous Show, and AlwaysRun falls back to
 * false.
 */
using RallaVik.DMF.Extensibility.FirstRun;
using System;
using System.Threading.Tasks;

namespace RallaVik.DMF.LocalService
{
    internal class FirstRunExtension
    {
        private readonly IFirstRunExperience _firstRunExperience;

        internal FirstRunExtension(IFirstRunExperience firstRunExperience)
        {
            _firstRunExperience = firstRunExperience;
        }

        internal async Task RunAsync()
        {
            await InvokeAsync(
                () => _firstRunExperience.RunAsync(),
                () => _firstRunExperience.Show());
        }

        internal bool AlwaysRun => GetValue(() => _firstRunExperience.AlwaysRun, false);

        /// <summary>
        /// Only MissingMethodException triggers the fallback; any other exception from func reaches
        /// the caller.
        /// </summary>
        private static async Task InvokeAsync(Func<Task> func, Action fallback)
        {
            try
            {
                await func();
            }
            catch (MissingMethodException)
            {
                fallback();
                await Task.CompletedTask;
            }
        }

        /// <summary>
        /// Returns defaultValue when the getter is missing at run time; for example, AlwaysRun
        /// yields false.
        /// </summary>
        private static T GetValue<T>(Func<T> func, T defaultValue = default)
        {
            try
            {
                return func();
            }
            catch (MissingMethodException)
            {
                return defaultValue;
            }
        }
    }
}
