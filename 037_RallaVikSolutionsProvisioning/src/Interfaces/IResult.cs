/*
 * Reports an operation's outcome to COM callers as a success flag, a message, and the result
 * components it covers.
 */
using System;
using System.Runtime.InteropServices;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("F6F4FF78-84C1-45BB-9DEE-00BF539B2536")]
    public interface IResult
    {
        bool Successful { get; set; }

        string Message { get; set; }

        IResultComponent[] ResultComponents { get; set; }
    }
}
