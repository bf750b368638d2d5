/*
 * XML root holding UI menus, which can fold a second custom menu set into the menus it already
 * has.
 */
using RallaVik.DMF.PnpCore.Domain.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
    [Serializable]
    [XmlRoot(ElementName = "Menus")]
    public class UIData
    {
        [XmlElement(ElementName = "Menu")]
        public List<UIMenu> Menus { get; set; } = new List<UIMenu>();

        internal void MergeCustomData(UIData customData)
        {
            // ToDictionary throws if two menus share a key.
            var menuByKey = Menus.ToDictionary(menu => menu.Key, m => m);

            foreach (var customMenu in customData.Menus)
            {
                // Each custom key must match an existing menu; otherwise it throws, and menus
                // earlier in the loop stay merged.
                if (!menuByKey.ContainsKey(customMenu.Key))
                {
                    throw new ApplicationException(
                        $"Custom menu '{customMenu.Key}' key is invalid, it must match a menu key");
                }

                var uiMenu = menuByKey[customMenu.Key];

                uiMenu.MergeCustomData(customMenu);
            }
        }
    }
}
