/*
 * Runs a telemetry action only when the wizard model's SendTelemetry is true; otherwise it skips
 * the action silently.
 */
using System;

namespace RallaVik.DMF.FirstRun
{
    using DMF.FirstRun.UI;

    public static class Telemetry
    {
        public static void Track(ExperienceViewModel experience, Action action)
        {
            if (experience.Model.SendTelemetry == false)
            {
                return;
            }

            action.Invoke();
        }
    }
}
