/*
 * Carries the result of validating a field value: it starts valid, and a handler may set IsValid
 * to false and fill Message.
 */
using System;
using RallaVik.DMF.Extensibility.Profiling;

namespace RallaVik.SharePoint.Types
{
    public class FieldValueValidatingEventArgs : EventArgs, IFieldValueValidatingEventArgs
    {
        public bool IsValid { get; set; }
        public string Message { get; set; }

        public FieldValueValidatingEventArgs()
        {
            IsValid = true;
        }
    }
}
