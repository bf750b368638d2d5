/*
 * Language entry: an unsigned numeric ID and a description, set by the constructor and still
 * writable through public setters.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.Data { 
    public class Language : ILanguage {
        public uint ID { get; set; }
        public string Description { get; set; }

        public Language(uint id, string description) {
            ID = id;
            Description = description;
        }
    }
}
