/*
 * Pairs a mail property's internal name with its display name. Equals is declared here so
 * comparison is callable through the interface.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    [ComVisible(true)]
    [Guid("38B96257-AAEE-4F38-ADCE-1704AA2B7034")]
    public interface IExpressionProperty
    {
        string DisplayName { get; set; }
        string PropertyName { get; set; }
        bool Equals(object obj);
    }
}
