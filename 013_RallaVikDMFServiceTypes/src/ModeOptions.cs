/*
 * Carries a list of mode strings and one compact-navigation flag.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes
{
    public class ModeOptions
    {
        public List<string> Modes { get; set; }
        public bool UseCompactNavigation { get; set; }
    }
}
