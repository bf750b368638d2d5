/*
 * A COM-visible locale entry that pairs an unsigned numeric ID with a text description.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("F6382556-6BD9-4930-A860-6B2E7AA2010C")]
    public interface ILocale
    {
        uint ID { get; set; }

        string Description { get; set; }
    }
}
