/*
 * Keeps the server's sparse numbers, so a value cast from a response maps directly; 0 is Invalid.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    // https://msdn.microsoft.com/en-us/library/microsoft.sharepoint.client.calculateddatatype.aspx
    public enum CalculatedFieldOutputType
    {
        Invalid = 0,
        Text = 2,
        DateTime = 4,
        Boolean = 8,
        Number = 9,
        Currency = 10,
    }
}
