using System;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    /// <summary>
    /// PnP template handlers. The values equal those of PnP Core's Handlers enum, because they are
    /// passed to PnP as an int by reflection.
    /// </summary>
    [Flags]
    public enum Handlers
    {
        None = 0,
        Features = 16,
        Fields = 32,
        Lists = 128,
        TermGroups = 16384,
        ContentTypes = 131072
    }
}
