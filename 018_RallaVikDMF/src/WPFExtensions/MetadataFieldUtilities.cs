/*
 * Decides whether a field should be offered for input in a metadata prompt, using its field flags
 * and two settings. Hidden fields are never shown. A calculated field is shown only if its
 * internal name appears in a semicolon-separated setting. Other fields are dropped if they are
 * read-only, missing from the edit form (except AverageRating), reserved by DMF, FileLeafRef, or
 * Title while the title option is NeverShow. The list of calculated names is read once and cached.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows;

using RallaVik.SharePoint.Types;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Utilities;
using System.Windows.Automation.Peers;
using System.Windows.Automation;
using System.ComponentModel;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.ServiceProxy;

namespace RallaVik.DMF.WPFExtensions
{
    internal static class MetadataFieldUtilities
    {

        /// <summary>
        /// The calculated check returns before ReadOnly and ShowInEditForm are tested, so a listed
        /// calculated field is shown whatever those flags say.
        /// </summary>
        internal static bool showPromptForField(FieldValue fv)
        {

            string internalName = fv.Field.InternalName;

            if (fv.Field.Hidden) return false;
            if (fv.Field.IsCalculated )
            {
                if (ShowCalculatedField(fv))
                    return true;
                else
                    return false;
            }
            if (fv.Field.ReadOnly) return false;
            // AverageRating fields stay eligible even when hidden from the edit form.
            if (!fv.Field.ShowInEditForm && fv.Field.Type != "AverageRating")
                return false;
            if (fv.Field.IsDmfReservedProperty) return false;
            if (internalName == "FileLeafRef") return false;
            if (internalName == "Title")
            {
                if (DMFUtilities.Settings.TitleFieldOption.selectedOption == DMFUtilities.Settings.TitleFieldOption.NeverShow)
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Lists the of calculated fields we want to support.
        /// </summary>
        /// <param name="fv">The fv.</param>
        /// <returns></returns>
        private static bool ShowCalculatedField(FieldValue fv)
        {
            // Matching ignores case, so a configured name of "mycalc" matches an internal name of
            // "MyCalc".
            return CalculatedFieldsToShow.Exists(x =>
                x.Equals(fv.Field.InternalName, StringComparison.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// This is filled on first use and never refreshed, so later changes to the setting are not
        /// seen.
        /// </summary>
        private static List<string> _CalculatedFieldsToShow;

        private static List<string> CalculatedFieldsToShow
        {
            get
            {
                if (_CalculatedFieldsToShow == null)
                {
                    var OutlookFixCalculatedFields = DMFUtilities.DMFSettings.Current.CalculatedFieldsForProfiling.Value;
                    if (OutlookFixCalculatedFields == null) OutlookFixCalculatedFields = string.Empty;
                    // A null setting is treated as empty so Split cannot throw, and "A;B" becomes
                    // the two names A and B.
                    _CalculatedFieldsToShow = new List<string>(OutlookFixCalculatedFields.Split(';'));
                }
                return _CalculatedFieldsToShow;
            }
        }
    }
}
