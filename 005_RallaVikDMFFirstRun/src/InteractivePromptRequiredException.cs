/*
 * Serializable exception that ServiceOperations.AcquireTokenAsync throws and catches itself when a
 * sign-in prompt is forced. This lets the forced case share the interactive branch used after a
 * failed silent attempt.
 */
using System;
using System.Runtime.Serialization;

namespace RallaVik.DMF.FirstRun
{
    [Serializable]
    public class InteractivePromptRequiredException : Exception
    {
        public InteractivePromptRequiredException() { }
        public InteractivePromptRequiredException(string message) : base(message) { }
        public InteractivePromptRequiredException(string message, Exception innerException) : base(message, innerException) { }
        protected InteractivePromptRequiredException(
  SerializationInfo info,
  StreamingContext context) : base(info, context) { }
    }

}
