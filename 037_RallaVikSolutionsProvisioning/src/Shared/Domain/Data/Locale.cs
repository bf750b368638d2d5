/*
 * Locale entry implementing ILocale, shaped like Language: an unsigned numeric ID and a
 * description, both set by the constructor.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.Data { 
    public class Locale : ILocale {
        public uint ID { get; set; }
        public string Description { get; set; }

        public Locale(uint id, string description) {
            ID = id;
            Description = description;
        }
    }
}
