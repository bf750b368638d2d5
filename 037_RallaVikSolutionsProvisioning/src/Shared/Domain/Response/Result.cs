/*
 * Outcome of an operation: a success flag, an optional message and an optional array of
 * per-component results; the last two start null.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.Response { 
    public class Result : IResult {
        public bool Successful { get; set; }
        public string? Message { get; set; }
        public IResultComponent[]? ResultComponents { get; set; }
    }
}
