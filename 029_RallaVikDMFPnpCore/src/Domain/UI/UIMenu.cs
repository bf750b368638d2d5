/*
 * Menu data read from XML. A menu holds options, and each option points at a package and an
 * optional sub-package and is limited by site templates. UIMenuContext holds an option type,
 * scope, fallback title, policy setting name and an optional uppercased key, and prints them as
 * one string. Clone copies a menu and each of its options into new instances. MergeCustomData
 * overlays a custom menu: options are matched by Key, matched ones merge field by field and mark
 * themselves Custom on any change, and unmatched ones are added as New.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.UI
{
    public class UIMenuContext
    {
        /// <summary>
        /// True only when built with the key-taking constructor and a non-blank key; the other
        /// constructor leaves Key null.
        /// </summary>
        public bool HasKey => !string.IsNullOrWhiteSpace(Key);

        public string Key { get; private set; }

        public UIOptionType OptionType { get; private set; }

        public SpScope SpScope { get; private set; }

        public string FallbackTitle { get; private set; }

        public string PolicySettingName { get; private set; }

        public UIMenuContext(
            UIOptionType optionType,
            SpScope spScope,
            string fallbackTitle,
            string policySettingName)
        {
            OptionType = optionType;
            SpScope = spScope;
            FallbackTitle = fallbackTitle;
            PolicySettingName = policySettingName;
        }

        public UIMenuContext(
            string key,
            UIOptionType optionType,
            SpScope spScope,
            string fallbackTitle,
            string policySettingName)
            : this(optionType, spScope, fallbackTitle, policySettingName)
        {
            // The key is stored uppercased, e.g. 'menu1' becomes 'MENU1'; a null key throws here.
            Key = key.ToUpper();
        }

        /// <summary>
        /// Key is left out of the text, which reads like
        /// OptionType=...;SpScope=Site;Fallback_Title="Home";PolicySetting_Name="P1".
        /// </summary>
        public string UIMenuContextToString()
        {
            return string.Format(
                    "OptionType={0};SpScope={1};Fallback_Title=\"{2}\";PolicySetting_Name=\"{3}\"",
                    OptionType,
                    SpScope,
                    FallbackTitle,
                    PolicySettingName
                );
        }
    }

    [Serializable]
    [XmlType(TypeName = "Menu")]
    public class UIMenu : CommonBase
    {
        [XmlAttribute(AttributeName = "OptionType")]
        public UIOptionType OptionType { get; set; }

        [XmlAttribute(AttributeName = "SpScope")]
        public SpScope SpScope { get; set; }

        [XmlElement(ElementName = "Option")]
        public List<UIOption> Options { get; set; } = new List<UIOption>();

        /// <summary>
        /// Copies the menu's own values and clones each option, so the new Options list and its
        /// entries are separate from this menu's.
        /// </summary>
        public UIMenu Clone()
        {
            var clonedMenu = new UIMenu
            {
                DataType = this.DataType,
                Key = this.Key,
                Title = this.Title,
                OptionType = this.OptionType,
                SpScope = this.SpScope,
                Options = new List<UIOption>()

            };

            foreach (var option in Options)
            {
                clonedMenu.Options.Add(option.Clone());
            }
            return clonedMenu;
        }

        /// <summary>
        /// A non-blank custom title replaces this one and marks the menu Custom; option changes
        /// mark only the options themselves, not the menu.
        /// </summary>
        internal void MergeCustomData(UIMenu customMenu)
        {
            if (!string.IsNullOrWhiteSpace(customMenu.Title))
            {
                this.Title = customMenu.Title;
                this.DataType = DataType.Custom;
            }

            // Existing options need distinct keys, as ToDictionary throws on a duplicate. Custom
            // options with a key not yet present are added as New, while matching ones are merged
            // in place.
            var optionHashByKey = Options.ToDictionary(option => option.Key, o => o);
            foreach (var customOption in customMenu.Options)
            {
                if (optionHashByKey.ContainsKey(customOption.Key))
                {
                    optionHashByKey[customOption.Key].MergeCustomData(customOption);
                    continue;
                }

                customOption.DataType = DataType.New;
                optionHashByKey.Add(customOption.Key, customOption);
            }

            this.Options = optionHashByKey.Values.ToList();
        }
    }

    [Serializable]
    [XmlType(TypeName = "Option")]
    public class UIOption : CommonBase
    {
        /// <summary>
        /// PackageKey reads back uppercased, or null when blank, while SubPackageKey reads as empty
        /// rather than null when blank.
        /// </summary>
        private string _packageKey;

        [XmlAttribute(AttributeName = "PackageKey")]
        public string PackageKey
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_packageKey))
                    return _packageKey.ToUpper();
                return null;
            }
            set
            {
                _packageKey = value;
            }
        }

        [XmlAttribute(AttributeName = "SubPackageKey")]
        public string SubPackageKey
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_subPackageKey))
                    return _subPackageKey.ToUpper();
                return string.Empty;
            }
            set
            {
                _subPackageKey = value;
            }
        }

        /// <summary>
        /// True for a non-blank sub-package key other than '*'; e.g. 'ab' gives true, while '*' and
        /// a blank key give false.
        /// </summary>
        public bool SubPackageKeyHasFilterableValue() => !string.IsNullOrWhiteSpace(SubPackageKey) && !SubPackageKeyIsAsterisk();

        /// <summary>
        /// The getter never returns null, so this depends only on the value being '*'.
        /// </summary>
        public bool SubPackageKeyIsAsterisk() => SubPackageKey != null && SubPackageKey.Equals("*");

        [XmlAttribute(AttributeName = "IncludeList")]
        public bool IncludeList { get; set; }

        [XmlAttribute(AttributeName = "IncludeRepair")]
        public bool IncludeRepair { get; set; }

        [XmlAttribute(AttributeName = "IncludeConfigurationZipFiles")]
        public bool IncludeConfigurationZipFiles { get; set; }

        [XmlElement(ElementName = "Description")]
        public string Description
        {
            // Reads back trimmed, so '  Text ' gives 'Text'; a blank description reads as empty.
            get
            {
                if (!string.IsNullOrWhiteSpace(_description))
                    return _description.Trim();
                return string.Empty;
            }
            set
            {
                _description = value;
            }
        }

        /// <summary>
        /// True for '*', which is also the default set below.
        /// </summary>
        public bool SiteTemplateIsAsterisk() => SiteTemplate != null && SiteTemplate.Equals("*");

        /// <summary>
        /// Case-insensitive whole-string match; '*' is not treated as a wildcard here.
        /// </summary>
        public bool EqualsSiteTemplate(string templateNameAndConfigurationId) 
            => SiteTemplate.Equals(templateNameAndConfigurationId, System.StringComparison.OrdinalIgnoreCase);
        
        public bool EqualsExcludeSiteTemplate(string templateNameAndConfigurationId) 
            => ExcludeSiteTemplate.Equals(templateNameAndConfigurationId, System.StringComparison.OrdinalIgnoreCase);

        private string _subPackageKey = string.Empty;

        /// <summary>
        /// Defaults of 999, true and true apply when the XML omits these attributes.
        /// MergeCustomData copies SortOrder and Enabled over differing values, so omitting them in
        /// a custom option resets a merged option to 999 or true.
        /// </summary>
        [XmlAttribute(AttributeName = "SortOrder")]
        public int SortOrder { get; set; } = 999;

        [XmlAttribute(AttributeName = "Enabled")]
        public bool Enabled { get; set; } = true;

        [XmlAttribute(AttributeName = "IsFiltered")]
        public bool IsFiltered { get; set; } = true;

        string _description = string.Empty;

        [XmlAttribute(AttributeName = "SiteTemplate")]
        public string SiteTemplate { get; set; } = "*";

        /// <summary>
        /// Empty by default, which EqualsExcludeSiteTemplate matches only against an empty string.
        /// </summary>
        [XmlAttribute(AttributeName = "ExcludeSiteTemplate")]
        public string ExcludeSiteTemplate { get; set; } = "";

        /// <summary>
        /// Leads with the sub-package key when it is filterable, otherwise with the package key,
        /// then the title; e.g. PackageKey 'pkg' with SubPackageKey '*' leads with 'PKG'.
        /// </summary>
        public string UIOptionToString()
        {
            var msg = new System.Text.StringBuilder();
            msg.Append((SubPackageKeyHasFilterableValue() ? SubPackageKey : PackageKey) + " " + Title + " (Key:'" + Key + "',");
            msg.Append("PackageKey:'" + PackageKey + "',");
            msg.Append("SubPackageKey:'" + SubPackageKey + "',");
            msg.Append($"Enabled:{ Enabled},");
            msg.Append($"IsFiltered:{ IsFiltered},");
            msg.Append("SiteTemplate:'" + SiteTemplate + "',");
            msg.Append("ExcludeSiteTemplate:'" + ExcludeSiteTemplate + "',");
            msg.Append($"IncludeConfigurationZipFiles:'{IncludeConfigurationZipFiles}',");
            msg.Append("DataType:'" + Helpers.XmlDataHelper.DataTypeToString(DataType) + "')");

            return msg.ToString();
        }

        /// <summary>
        /// Copies through the getters, so the clone holds the normalized forms: uppercased keys, a
        /// trimmed description and null for a blank PackageKey.
        /// </summary>
        public UIOption Clone()
        {
            var clonedOption = new UIOption
            {
                DataType = this.DataType,
                Key = this.Key,
                Title = this.Title,
                PackageKey = this.PackageKey,
                SubPackageKey = this.SubPackageKey,
                SortOrder = this.SortOrder,
                Enabled = this.Enabled,
                IncludeList = this.IncludeList,
                Description = this.Description,
                IsFiltered = this.IsFiltered,
                IncludeRepair = this.IncludeRepair,
                SiteTemplate = this.SiteTemplate,
                ExcludeSiteTemplate = this.ExcludeSiteTemplate,
                IncludeConfigurationZipFiles = this.IncludeConfigurationZipFiles
            };
            return clonedOption;
        }

        /// <summary>
        /// Overlays the custom option's values. Strings are taken only when the custom value is
        /// non-blank and differs, compared case-sensitively after the getters' normalization.
        /// SortOrder and the Enabled and Include flags are taken whenever they differ. IsFiltered
        /// is not merged. Any change marks the option Custom; otherwise DataType stays as it was.
        /// </summary>
        internal void MergeCustomData(UIOption customOption)
        {
            var isModified = false;

            // Needs this option's Title to be non-null whenever the custom title is non-blank,
            // because Equals is called on it.
            if (!string.IsNullOrWhiteSpace(customOption.Title) && !this.Title.Equals(customOption.Title))
            {
                this.Title = customOption.Title;
                isModified = true;
            }

            // This option's PackageKey is null when blank, because the getter then returns null,
            // so the static comparison is used.
            if (!string.IsNullOrWhiteSpace(customOption.PackageKey) && !string.Equals(this.PackageKey, customOption.PackageKey))
            {
                this.PackageKey = customOption.PackageKey;
                isModified = true;
            }

            // This option's SubPackageKey is never null, because a blank one reads as empty, so
            // the instance Equals is enough here.
            if (!string.IsNullOrWhiteSpace(customOption.SubPackageKey) && !this.SubPackageKey.Equals(customOption.SubPackageKey))
            {
                this.SubPackageKey = customOption.SubPackageKey;
                isModified = true;
            }

            if (this.SortOrder != customOption.SortOrder)
            {
                this.SortOrder = customOption.SortOrder;
                isModified = true;
            }

            if (this.Enabled != customOption.Enabled)
            {
                this.Enabled = customOption.Enabled;
                isModified = true;
            }

            if (this.IncludeList != customOption.IncludeList)
            {
                this.IncludeList = customOption.IncludeList;
                isModified = true;
            }

            if (this.IncludeRepair != customOption.IncludeRepair)
            {
                this.IncludeRepair = customOption.IncludeRepair;
                isModified = true;
            }

            if (!string.IsNullOrWhiteSpace(customOption.Description) && !this.Description.Equals(customOption.Description))
            {
                this.Description = customOption.Description;
                isModified = true;
            }

            // A custom option that omits SiteTemplate still carries the default '*', which is
            // non-blank, so it replaces a specific template here.
            if (!string.IsNullOrWhiteSpace(customOption.SiteTemplate) && !this.SiteTemplate.Equals(customOption.SiteTemplate))
            {
                this.SiteTemplate = customOption.SiteTemplate;
                isModified = true;
            }

            if (!string.IsNullOrWhiteSpace(customOption.ExcludeSiteTemplate) && !this.ExcludeSiteTemplate.Equals(customOption.ExcludeSiteTemplate))
            {
                this.ExcludeSiteTemplate = customOption.ExcludeSiteTemplate;
                isModified = true;
            }

            if (this.IncludeConfigurationZipFiles != customOption.IncludeConfigurationZipFiles)
            {
                this.IncludeConfigurationZipFiles = customOption.IncludeConfigurationZipFiles;
                isModified = true;
            }

            if (isModified)
                DataType = DataType.Custom;
        }
    }
}
