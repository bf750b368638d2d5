/*
 * An internal interface for retrying an operation, optionally through a supplied action.
 */
using System;

namespace RallaVik.DMF.WPFExtensions.Interfaces
{
    interface IRetriable
    {
        void Retry();
        void Retry(Action VoidExecutioner);
    }
}
