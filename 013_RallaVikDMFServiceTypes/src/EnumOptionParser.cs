namespace RallaVik.DMF.ServiceTypes
{
    internal static partial class EnumOptionParser
    {
        /// <summary>
        /// Enum options are stored by member name, which ToEnumValue parses back.
        /// </summary>
        internal static string ToRegValue<T>(T value)
        {
            return value.ToString();
        }
    }
}
