/*
 * Timezone entry implementing ITimezone: a signed int ID and a name, both set by the constructor.
 * SpSiteCollection.TimezoneId is uint, so values pass between them with a conversion.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.Data { 
    public class Timezone : ITimezone {
        public int ID { get; set; }
        public string Name { get; set; }
        public Timezone(int id, string name) {
            ID = id;
            Name = name;
        }
    }
}
