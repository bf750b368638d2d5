using System;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// One file property held as three settable strings: name, type and value.
    /// </summary>
    public interface ImvSpFileProperty
    {
        String Name { get; set; }
        String Type { get; set; }
        String Value { get; set; }
    }
}
