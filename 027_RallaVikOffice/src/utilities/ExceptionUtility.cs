/*
 * Formats a COMException's HRESULT as eight uppercase hex digits, so -2147467259 becomes
 * 0x80004005.
 */
using System.Runtime.InteropServices;

namespace rallavik.office.utilities
{
    internal static class ExceptionUtility
    {
        internal static string GetHResult(COMException ex)
        {
            return string.Format("0x{0:X8}", ex.ErrorCode);
        }
    }
}
