/*
 * Scope names a template can target: the root site or a web.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    public struct TemplateScopes
    {
        public const String RootSite = "RootSite";
        public const String Web = "Web";
    }
}
