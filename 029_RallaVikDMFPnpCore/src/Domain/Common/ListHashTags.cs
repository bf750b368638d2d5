/*
 * String keys for a list's description, template type, title and URL segment, internal to this
 * assembly.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
    internal static class ListHashTags
    {
        internal const String Description = "LIST_DESCRIPTION";
        internal const String TemplateType = "LIST_TEMPLATE_TYPE";
        internal const String Title = "LIST_TITLE";
        internal const String UrlSegmentName = "LIST_URL_SEGMENT_NAME";
    }
}
