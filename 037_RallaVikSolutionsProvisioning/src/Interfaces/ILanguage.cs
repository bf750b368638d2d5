/*
 * Contract pairing a numeric language ID with a readable description; Language implements it.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces {
    [Guid("08B0D0F9-FA25-4EEF-88A9-88F01592486D")]
    public interface ILanguage {
        uint ID { get; set; }
        string Description { get; set; }
    }
}
