/*
 * A selectable site template, with its name plus configuration ID, a display name, a description,
 * an enabled switch and a sort position.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("6CDECA6D-A0E6-4DB6-8F93-C1FDF81AF2ED")]
    public interface ISiteTemplate
    {
        string TemplateNameAndConfigurationID { get; set; }

        string Name { get; set; }

        string Description { get; set; }

        bool Enabled { get; set; }

        int SortOrder { get; set; }
    }
}
