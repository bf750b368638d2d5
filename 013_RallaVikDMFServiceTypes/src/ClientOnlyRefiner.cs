/*
 * Holds one search refiner as a name with a list of entries, each entry carrying a count, name,
 * token and value. Both classes have parameterless constructors, so they can be built empty and
 * filled later.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes
{
    public class ClientOnlyRefinerEntry
    {
        public ClientOnlyRefinerEntry() { }

        public ClientOnlyRefinerEntry(long count, string name, string token, string value)
            : this()
        {
            Count = count;
            Name = name;
            Token = token;
            Value = value;
        }

        public long Count { get; set; }
        public string Name { get; set; }
        public string Token { get; set; }
        public string Value { get; set; }
    }

    public class ClientOnlyRefiner
    {
        public ClientOnlyRefiner()
        {
            // The list starts empty so callers can add entries straight away, and the named
            // constructor chains here to get the same start.
            RefinerEntries = new List<ClientOnlyRefinerEntry>();
        }

        public ClientOnlyRefiner(string name)
            : this()
        {
            Name = name;
        }

        public string Name { get; set; }
        public List<ClientOnlyRefinerEntry> RefinerEntries { get; set; }
    }
}
