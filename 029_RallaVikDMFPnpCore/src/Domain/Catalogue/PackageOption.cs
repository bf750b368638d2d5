/*
 * Package option holding a list of components. DataType changes are pushed down to every
 * component, and a merge overlays a custom option's components onto this one by key.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using System.Collections.Generic;
using System;
using System.Linq;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Catalogue
{
    [XmlType(TypeName = "Option")]
    [Serializable]
    public class PackageOption : CommonBase
    {
        [XmlElement(ElementName = "Component")]
        public List<PackageComponent> PackageComponents { get; set; } = new List<PackageComponent>();

        #region Interface

        [XmlIgnore]
        public override DataType DataType
        {
            get { return _dataType; }
            set
            {
              // Only a changed value is cascaded, so components keep their own DataType when the
              // same value is reassigned.
              if (value != _dataType)
              {
                foreach (PackageComponent currentComponent in PackageComponents)
                {
                  currentComponent.DataType = value;
                }
              }
              _dataType = value;
            }
        }

        internal void MergeCustomData(PackageOption packageOption)
        {
            // Both lists are keyed by component Key; ToDictionary throws if either list holds a
            // duplicate key.
            Dictionary<string, PackageComponent> harmonisedPackageComponents = PackageComponents.ToDictionary(component => component.Key, component => component);
            Dictionary<string, PackageComponent> customPackageComponents = packageOption.PackageComponents.ToDictionary(component => component.Key, component => component);

            this.Merge(harmonisedPackageComponents, customPackageComponents);

            // The list is rebuilt from the harmonised dictionary after Merge, so whatever that
            // dictionary then holds becomes the option's components.
            PackageComponents = harmonisedPackageComponents.Values.ToList();
        }

        #endregion Interface

        #region Fields

        private DataType _dataType = DataType.Default;

        #endregion Fields

    }
}
