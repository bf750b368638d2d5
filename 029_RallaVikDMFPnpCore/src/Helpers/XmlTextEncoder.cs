namespace RallaVik.DMF.PnpCore.Helpers
{
    /// <summary>
    /// Escapes text for use inside XML element content or attribute values.
    /// </summary>
    public static class XmlTextEncoder
    {
        public static string Encode(string text)
        {
            return text == null ? null : System.Security.SecurityElement.Escape(text);
        }
    }
}
