namespace RallaVik.DMF.PnpCore.Helpers
{
    /// <summary>
    /// XML Namespaces used in the codebase.
    /// </summary>
    public struct XmlNamespaces
    {
        /// <summary>
        /// The Schemas.dev.office.com PnP namespace.
        /// </summary>
        public const string PnpNamespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema";

        /// <summary>
        /// The PnP namespace declaration.
        /// </summary>
        public const string PnpNamespaceDeclaration = "xmlns:pnp=\"" + PnpNamespace + "\"";
    }
}
