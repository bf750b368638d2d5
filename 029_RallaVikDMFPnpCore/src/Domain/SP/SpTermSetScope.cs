/*
 * Upper-case scope names for term sets: site collection or tenant.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.SP
{
    public struct SpTermSetScope
    {
        public const String SiteCollection  = "SITECOLLECTION";
        public const String Tenant = "TENANT";
    }
}
