using System;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Marks tree items whose file list may open files while the item is selected (searches, recent files).
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = true)]
    public sealed class FileOpeningIsSupportedWhenTreeItemSelectedAttribute : Attribute
    {
    }
}
