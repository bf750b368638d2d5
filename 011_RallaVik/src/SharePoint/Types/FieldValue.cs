/*
 * Holds one field's value as a string and keeps selections parsed from it in step: a single
 * choice, a list of choices, people and taxonomy terms. Setting DisplayValue reruns SelectChoice,
 * SelectPeople and SelectTerms, each of which checks the field type and returns when it does not
 * apply, and then raises PropertyChanged. The constructors and factories assign the backing field
 * directly; some constructors then call InitValue, which normalizes the string by base type before
 * selecting. Value turns the selections back into the string to store, and Clone copies the value
 * and its selections while sharing the Field. Currency and number text is reformatted with
 * cultures taken from the field's LCID and schema XML.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.SharePoint.Types.Utilities;
using System.Xml.Linq;
// ReSharper disable MemberCanBeInternal
// ReSharper disable VirtualMemberNeverOverriden.Global
// ReSharper disable LocalizableElement

namespace RallaVik.SharePoint.Types
{
    [DebuggerDisplay("Name={_field.InternalName}, Value={_displayValue}")]
    public class FieldValue : IFieldValue, INotifyPropertyChanged
    {
        /// <summary>
        /// _displayValue is the text the Select methods parse; _choice is the single selection
        /// derived from it or assigned through Choice.
        /// </summary>
        private Field _field;
        private string _displayValue;
        private Field.Choice _choice;

        public event PropertyChangedEventHandler PropertyChanged;

        public ISPListItem ExistingListItem { get; set; }

        /// <summary>
        /// Filled by SelectTerms from DisplayValue and read by Value for taxonomy fields.
        /// </summary>
        private readonly List<FieldTaxonomyValue> _selectedTerms = new List<FieldTaxonomyValue>();

        public IList<FieldTaxonomyValue> SelectedTerms => _selectedTerms;

        public bool SaveAsFromOffice { get; set; }

        public bool Changed { get; set; }

        public ImvSpList List { get; set; }

        ISPList IFieldValue.List => List;

        public miveRenListItem ListItem { get; set; }

        ISPListItem IFieldValue.ListItem => ListItem;

        ISPListItem IFieldValue.ExistingListItem => ExistingListItem;

        public Field Field
        {
            get
            {
                return _field;
            }
            set
            {
                _field = value;
                OnPropertyChanged();
                // Running the DisplayValue setter again parses the current text against the new
                // field, so selections follow its type and choice list.
                DisplayValue = _displayValue;
            }
        }

        ISPField IFieldValue.Field => this.Field;

        public string FieldsName => this.Field.InternalName;

        /// <summary>
        /// Empty when there is no field, which InitValue treats as nothing to convert.
        /// </summary>
        private string FieldType => this.Field?.BaseType ?? string.Empty;

        public FieldValue(Field field)
        {
            // The field must not be null, because it is dereferenced straight away.
            _field = field;
            if (field.ContentType?.List != null)
            {
                List = field.ContentType.List;
            }

            // Only shared fields with a non-blank default start with that default; otherwise the
            // value stays empty and InitValue does not run.
            if (field.IsShared && !string.IsNullOrWhiteSpace(field.DefaultValue))
            {
                _displayValue = field.DefaultValue;
                InitValue();
            }

            LogInvalidDateTimeDisplayValueFormat();
        }

        private FieldValue()
        {
        }

        public FieldValue(Field field, BDCResult value)
        {
            if (field.ContentType?.List != null)
            {
                List = field.ContentType.List;
            }

            _field = field;
            // No InitValue runs here, so the display value stays empty and no selections are made;
            // only the BDC result is stored.
            SelectedBDCValue = value;
        }

        public FieldValue(Field field, string value)
        {
            _field = field;
            // Assigned to the backing field so that InitValue, rather than the setter, does the
            // first parse.
            _displayValue = value;
            if (field.ContentType?.List != null)
            {
                List = field.ContentType.List;
            }

            InitValue();
            LogInvalidDateTimeDisplayValueFormat();
        }

        public void InitValue()
        {
            string value = DisplayValue;
            string fieldType = FieldType;
            if (string.IsNullOrEmpty(fieldType))
            {
                return;
            }

            switch (fieldType)
            {
                case "Number":
                    // Number, Currency and Boolean go through the setter, so the converted text is
                    // also parsed by all three Select methods and change listeners are notified.
                    DisplayValue = ConvertNumber(value);
                    break;
                case "Currency":
                    DisplayValue = ConvertCurrency(value);
                    break;
                case "Boolean":
                    DisplayValue = ConvertBoolean(value);
                    break;
                case "Text":
                    // Text longer than 255 characters is cut to its first 255; the setter already
                    // runs SelectChoice, hence the break.
                    if (value?.Length > 255)
                    {
                        DisplayValue = value.Substring(0, 255);
                        break;
                    }
                    SelectChoice();
                    break;
                // User and taxonomy fields only rebuild their own selection list; the setter is
                // not used, so no PropertyChanged is raised.
                case "User":
                case "UserMulti":
                    SelectPeople();
                    break;
                case "TaxonomyFieldType":
                case "TaxonomyFieldTypeMulti":
                    SelectTerms();
                    break;
                default:
                    SelectChoice();
                    break;
            }
        }

        public void SetFieldContext(ImvSpList list, miveRenListItem listItem)
        {
            List = list;
            ListItem = listItem;
        }

        /// <summary>
        /// Raises the Validating event.
        /// </summary>
        /// <param name="e"></param>
        public void OnValidating(FieldValueValidatingEventArgs e)
        {
            Validating?.Invoke(this, e);
        }

        /// <summary>
        /// Raises the Submitted event.
        /// </summary>
        public void OnSubmitted()
        {
            Submitted?.Invoke(this, null);
        }

        /// <summary>
        /// Fills an empty value with the field default without raising PropertyChanged; a non-empty
        /// value or a missing default leaves everything as it is.
        /// </summary>
        public void ApplyLibraryDefault()
        {
            if (string.IsNullOrEmpty(_field.DefaultValue)) return;
            if (!string.IsNullOrEmpty(_displayValue)) return;
            _displayValue = _field.DefaultValue;

            // User fields get their people parsed and then fall through to SelectChoice as well.
            if (_field.BaseType == "User" || _field.BaseType == "UserMulti")
            {
                SelectPeople();
            }

            // Taxonomy fields return here, so SelectedTerms is not rebuilt from the default.
            if (_field.BaseType == "TaxonomyFieldType" || _field.BaseType == "TaxonomyFieldTypeMulti")
            {
                return;
            }

            SelectChoice();
        }

        private void SelectPeople()
        {
            // Cleared first, so people from an earlier value never survive a new one, even when a
            // check below returns.
            SelectedPeople.Clear();

            var values = DisplayValue;
            if (string.IsNullOrEmpty(values))
            {
                return;
            }

            if (_field?.BaseType != "User" && _field?.BaseType != "UserMulti")
            {
                return;
            }

            // "12;#Ann;#15;#Bob" gives two entries, one built from key 12 with "Ann" and one from
            // key 15 with "Bob".
            var keyValues = ParseDelimitedKeyValues(values);

            foreach (var item in keyValues)
            {
                var user = new miveRenPersonOrGroup(item.Key, item.Value, string.Empty);
                SelectedPeople.Add(user);
            }
        }

        public event FieldValueValidatingEventHandler Validating;

        public event EventHandler Submitted;

        public string DisplayValue
        {
            // Null is replaced by an empty string and cached, so readers never see null.
            get { return _displayValue ?? (_displayValue = string.Empty); }
            set
            {
                _displayValue = value;
                // The date check only logs; the three Select calls then rebuild the selections
                // from the new text before listeners are notified.
                LogInvalidDateTimeDisplayValueFormat();
                SelectChoice();
                SelectPeople();
                SelectTerms();
                OnPropertyChanged();
            }
        }

        private void LogInvalidDateTimeDisplayValueFormat()
        {
            try
            {
                string displayValue = DisplayValue;
                if (string.IsNullOrEmpty(displayValue))
                {
                    return;
                }
                string fieldType = _field?.BaseType;
                switch (fieldType)
                {
                    case "DateTime":
                    case "Date":
                        {
                            // Only DateTime and Date fields are checked; a failed parse is logged,
                            // never thrown, and the parsed value is discarded.
                            if (!DateTimeUtility.TryParseISO8601String(displayValue, out DateTime tmp))
                            {
                                Logger.WriteWarning("Unable to parse DateTime string. Expected an ISO 8601 string. DisplayValue=" + displayValue);
                            }
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteError(ex.ToString());
            }
        }

        public BDCResult SelectedBDCValue { get; set; }

        private void SelectTerms()
        {
            _selectedTerms.Clear();

            // Checks Type rather than BaseType; the prefix test accepts both the single and the
            // Multi taxonomy type.
            var selectedType = _field?.Type;
            if (string.IsNullOrWhiteSpace(selectedType) || !selectedType.StartsWith("TaxonomyFieldType"))
            {
                return;
            }

            // CreateFromFieldValues returns an empty list rather than throwing on bad text.
            var values = FieldTaxonomyValue.CreateFromFieldValues(DisplayValue);
            if(values.Any())
            {
                _selectedTerms.AddRange(values);
            }
        }

        private void SelectChoice()
        {
            var displayValue = DisplayValue ?? string.Empty;
            // With no choice list the current _choice is left untouched, not cleared.
            if (_field?.Choices == null)
            {
                return;
            }

            // multi choice and lookups have same format

            if (displayValue.Contains(";#") || _field.BaseType == "MultiChoice")
            {
                SelectChoicesMulti(displayValue);
                return;
            }

            // Reached only for single values without ";#"; an empty one clears the selection.
            if (string.IsNullOrEmpty(displayValue))
            {
                _choice = null;
                return;
            }

            var found = _field.Choices.FirstOrDefault(c => c != null && c.Equals(displayValue));
            if (found != null)
            {
                _choice = found;
                return;
            }

            // An unknown value becomes a new choice whose id and name are both the text when the
            // field allows fill-in choices; otherwise the selection is cleared.
            var fillIn = _field.ChoiceInfo1?.FillInChoice ?? false;
            _choice = fillIn ? new Field.Choice(displayValue, displayValue) : null;
        }

        private static bool IsMultiFieldType(string fieldType)
        {
            if (fieldType == "MultiChoice" || fieldType == "LookupMulti") return true;
            return false;
        }

        private static bool IsChoiceFieldType(string fieldType)
        {
            if (fieldType == "Choice" || fieldType == "Lookup") return true;
            return false;
        }

        private void SelectChoicesMulti(string displayValue)
        {
            // MultiChoice and LookupMulti rebuild SelectedChoices from every ";#" token.
            if (IsMultiFieldType(_field.BaseType))
            {
                SetSelectedChoicesMulti(displayValue);
                return;
            }

            //if the field is a lookup field and there is only ONE selected choice then, and only then,
            //assign the _choice field and use SelectedChoiceItem as the Selected Item for usability
            if (!IsChoiceFieldType(_field.BaseType)) return;
            // Base types other than Choice and Lookup keep their selections; pairs such as
            // "4;#Red" are matched by their numeric key.
            var vals = ParseDelimitedKeyValues(displayValue);
            if (Field.IsLookupBaseType && vals.Count == 1)
            {
                var key = vals.First();
                // The key is turned back into invariant text so that TryGetMatchingChoice can
                // compare it with choice ids.
                if (TryGetMatchingChoice(key.Key.ToString(CultureInfo.InvariantCulture), out Field.Choice matchingChoice))
                {
                    _choice = matchingChoice;
                }
                return;
            }

            foreach (var kvp in vals)
            {
                // Several pairs, or one pair on a Choice field, add each matched choice unless it
                // is already in the list; keys with no match are skipped.
                if (TryGetMatchingChoice(kvp.Key.ToString(CultureInfo.InvariantCulture), out Field.Choice matchingChoice) &&
                    !SelectedChoices.Contains(matchingChoice))
                {
                    SelectedChoices.Add(matchingChoice);
                }
            }
        }

        private void SetSelectedChoicesMulti(string displayValue)
        {
            // Cleared first, so the list reflects only the tokens of this value.
            SelectedChoices.Clear();
            // Empty tokens are dropped, e.g. "Red;#;#Blue" gives "Red" and "Blue"; in lookup text
            // both the ids and the names become tokens, and each is matched on its own.
            var displayValues = displayValue.Split(new[] { ";#" }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var value in displayValues)
            {
                if (!TryGetMatchingChoice(value, out Field.Choice choice))
                {
                    if (!(_field.ChoiceInfo1?.FillInChoice ?? false))
                    {
                        continue;
                    }
                    // no matching choice was found but fill-in is allowed, so create a choice from the value
                    choice = new Field.Choice(value, value);
                }
                // Duplicates are detected with Choice.Equals, so two tokens that resolve to equal
                // choices add a single entry.
                if (!SelectedChoices.Any(c => choice.Equals(c)))
                {
                    SelectedChoices.Add(choice);
                }
            }
        }

        /// <summary>
        /// Tries three lookups in order and returns the first hit: the choice's own Equals against
        /// the text, then an exact id match, then a case-insensitive display name match; null
        /// entries in the list are skipped.
        /// </summary>
        private bool TryGetMatchingChoice(string id, out Field.Choice matchingChoice)
        {
            matchingChoice = null;

            if (string.IsNullOrEmpty(id))
            {
                // do not throw an exception.  Instead fail silently.  This API is meant for internal consumption.
                return false;
            }

            var choices = _field.Choices;
            if (choices == null || !choices.Any())
            {
                return false;
            }

            // try looking for exact match so that in the case where the choice names have " " one can search by id
            var found = choices.FirstOrDefault(c => c != null && c.Equals(id));
            if (found != null)
            {
                matchingChoice = found;
                return true;
            }

            // try matching on ID only as from selected items we often don't get DisplayName;
            var matchId =
                choices.FirstOrDefault(c => !string.IsNullOrEmpty(c?.Id) && c.Id == id);
            if (matchId != null)
            {
                matchingChoice = matchId;
                return true;
            }

            // try matching on DisplayName ignoring case
            var matchDN =
             choices.FirstOrDefault(c =>
                 c != null &&
                 !string.IsNullOrEmpty(c.DisplayName) &&
                 c.DisplayName.Equals(id, StringComparison.OrdinalIgnoreCase));

            if (matchDN != null)
            {
                matchingChoice = matchDN;
                return true;
            }

            return false;
        }

        internal static CultureInfo GetFieldCultureInfo(FieldValue fieldValue, XDocument xDoc)
        {
            try
            {
                // The LCID attribute of the first Field element in the schema wins; a missing,
                // empty, non-numeric or zero attribute falls back to the field's positive LCID and
                // then to the current UI culture.
                var xTarget = xDoc?.Descendants("Field").FirstOrDefault();
                var xAttribute = xTarget?.Attributes("LCID").FirstOrDefault();
                var lcid = xAttribute != null && !string.IsNullOrEmpty(xAttribute.Value) && int.TryParse(xAttribute.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out var tmpVal) ? tmpVal : 0;
                if (lcid != 0)
                {
                    // Passing false for useUserOverride ignores the current user's regional
                    // overrides for that culture.
                    return new CultureInfo(lcid, false);
                }

                if (fieldValue.Field?.LCID is int fvLCID && fvLCID > 0)
                {
                    return new CultureInfo(fvLCID, false);
                }

                return Thread.CurrentThread.CurrentUICulture;
            }
            catch (Exception ex)
            {
                // An LCID that CultureInfo rejects throws and ends up here, giving the current UI
                // culture.
                Logger.WriteWarning(ex.ToString());
                return Thread.CurrentThread.CurrentUICulture;
            }
        }

        /// <summary>
        /// Parses delimited key values
        /// </summary>
        private static IDictionary<int, string> ParseDelimitedKeyValues(string delimitedString)
        {
            IDictionary<int, string> keyValues = new Dictionary<int, string>();
            if (string.IsNullOrEmpty(delimitedString))
            {
                return keyValues;
            }

            var delimeterSplit = delimitedString.Split(new[] { ";#" }, StringSplitOptions.None);
            // Walks the parts in pairs: a trailing unpaired part is ignored, a non-integer key
            // skips its pair, and a repeated key keeps the last name; "12;#Ann;#x;#Bob;#15" gives
            // only 12 with "Ann".
            for (int i = 0; i < delimeterSplit.Length - 1; i += 2)
            {
                int key;
                if (int.TryParse(delimeterSplit[i], out key))
                {
                    string value = delimeterSplit[i + 1] ?? string.Empty;
                    keyValues[key] = value;
                }
            }
            return keyValues;
        }

        private readonly List<miveRenPersonOrGroup> _selectedPeople = new List<miveRenPersonOrGroup>();

        public IList<miveRenPersonOrGroup> SelectedPeople => _selectedPeople;

        IEnumerable<ISPPrincipal> IFieldValue.SelectedPeople => SelectedPeople;

        public Field.Choice Choice
        {
            get { return _choice; }
            set
            {
                _choice = value;
                OnPropertyChanged();
                // Only an integer id produces text, e.g. id "4" with name "Red" gives "4;#Red"; a
                // null choice or any other id gives an empty value. The backing field is written
                // directly, so SelectedChoices, people and terms are not rebuilt.
                _displayValue = value != null && int.TryParse(value.Id, NumberStyles.Integer, CultureInfo.InvariantCulture, out int i)
                    ? $@"{i};#{value.DisplayName}"
                    : string.Empty;
                OnPropertyChanged(nameof(DisplayValue));
            }
        }

        IFieldChoiceValue IFieldValue.Choice => Choice;

        public string Value
        {
            get
            {
                if (_field == null)
                {
                    return DisplayValue;
                }

                // A lookup with a selected choice is stored as its id followed by ";#;#", e.g.
                // "4;#;#", whatever DisplayValue holds.
                if (_field.IsLookupBaseType && _choice != null)
                {
                    return _choice.Id + ";#;#";
                }
                
                string fieldType = FieldType;
                if (fieldType == "TaxonomyFieldType" || fieldType == "TaxonomyFieldTypeMulti")
                {
                    // Taxonomy values are rebuilt from SelectedTerms, e.g.
                    // "5;#Finance|g1;-1;#HR|g2", and are empty when no terms were parsed.
                    return string.Join(";", SelectedTerms.Select(t => t.Value));
                }
                return DisplayValue;
            }
        }

        public static List<FieldValue> CreateForContentType(miveRenContentType ct)
        {
            // Uses the private constructor and private fields, so neither InitValue nor any Select
            // method runs; the result is a pair of plain Text values holding the content type name
            // and id.
            FieldValue contentTypeValue = new FieldValue();
            contentTypeValue._field = new Field();
            contentTypeValue._field.InternalName = "ContentType";
            contentTypeValue._displayValue = ct.Name;
            contentTypeValue._field.Type = "Text";
            FieldValue contentTypeIdValue = new FieldValue();
            contentTypeIdValue._field = new Field();
            contentTypeIdValue._field.InternalName = "ContentTypeId";
            contentTypeIdValue._displayValue = ct.Id;
            contentTypeIdValue._field.Type = "Text";
            return new List<FieldValue>() { contentTypeValue, contentTypeIdValue };
        }

        public static List<FieldValue> CreateForContentType(miveRenContentTypeInfo ct)
        {
            // Same as the overload above, reading Name and Id from the info object.
            FieldValue contentTypeValue = new FieldValue();
            contentTypeValue._field = new Field();
            contentTypeValue._field.InternalName = "ContentType";
            contentTypeValue._displayValue = ct.Name;
            contentTypeValue._field.Type = "Text";
            FieldValue contentTypeIdValue = new FieldValue();
            contentTypeIdValue._field = new Field();
            contentTypeIdValue._field.InternalName = "ContentTypeId";
            contentTypeIdValue._displayValue = ct.Id;
            contentTypeIdValue._field.Type = "Text";
            return new List<FieldValue>() { contentTypeValue, contentTypeIdValue };
        }

        public static FieldValue GetTitleField(string val)
        {
            // Builds a bare Text value named Title that holds the given text without parsing;
            // GetNameField and GetIdField do the same for Name and ID.
            FieldValue ret = new FieldValue();
            ret._field = new Field();
            ret._field.Type = "Text";
            ret._field.InternalName = "Title";
            ret._displayValue = val;
            return ret;
        }

        public static FieldValue GetNameField(string val)
        {
            FieldValue ret = new FieldValue();
            ret._field = new Field();
            ret._field.Type = "Text";
            ret._field.InternalName = "Name";
            ret._displayValue = val;
            return ret;
        }

        public static FieldValue GetIdField(string val)
        {
            FieldValue ret = new FieldValue();
            ret._field = new Field();
            ret._field.Type = "Text";
            ret._field.InternalName = "ID";
            ret._displayValue = val;
            return ret;
        }

        public FieldValue Clone()
        {
            FieldValue ret = new FieldValue();
            // The Field is shared, not copied, while the choice, the BDC result and each selected
            // choice, person and term are cloned. List, ListItem, ExistingListItem, Changed,
            // SaveAsFromOffice and event subscribers are not carried over.
            ret._field = _field;
            ret._displayValue = _displayValue;
            ret._choice = _choice?.Clone();
            ret.SelectedBDCValue = SelectedBDCValue?.Clone();
            ret._selectedChoices.AddRange(SelectedChoices.Select(x => x.Clone()).ToList());
            ret._selectedPeople.AddRange(SelectedPeople.Select(x => x.Clone()).ToList());
            ret._selectedTerms.AddRange(SelectedTerms.Select(x => x.Clone()));
            return ret;
        }

        IFieldValue IFieldValue.Clone() => Clone();

        public static List<FieldValue> CloneList(List<FieldValue> original)
        {
            List<FieldValue> ret = new List<FieldValue>();
            foreach (var item in original)
            {
                // Each item goes through Clone, so the new list shares Field instances with the
                // original.
                ret.Add(item.Clone());
            }
            return ret;
        }

        private readonly List<Field.Choice> _selectedChoices = new List<Field.Choice>();

        public IList<Field.Choice> SelectedChoices => _selectedChoices;

        IEnumerable<IFieldChoiceValue> IFieldValue.SelectedChoices => SelectedChoices;

        #region Converters
        /// <summary>
        /// Returns empty for empty input, and returns the input unchanged when it is not an
        /// invariant-culture number or when formatting throws.
        /// </summary>
        private string ConvertCurrency(string value)
        {
            try
            {
                if (string.IsNullOrEmpty(value))
                {
                    return string.Empty;
                }
                decimal number;
                if (!decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out number))
                {
                    return value;
                }
                // A culture built this way has a writable NumberFormat, which the assignments
                // below rely on.
                var fieldCultureInfo = new CultureInfo(_field.LCID, false); // this is the culture in which the user browsing the site sees the field value
                var xDoc = XDocument.Parse(_field.Xml);
                // A numeric Format supplies the decimal places; otherwise they come from the
                // schema XML. A negative result keeps the field culture's digits unless the site
                // culture differs, in which case the invariant culture's two digits are used.
                var formatDecimals = int.TryParse(_field.Format, out var tmpVal) ? tmpVal : NumberFieldValueConverter.GetNumberOfDecimalPlacesFromField(xDoc);
                var siteCulture = GetFieldCultureInfo(this, xDoc);
                if (formatDecimals > -1)
                {
                    fieldCultureInfo.NumberFormat.CurrencyDecimalDigits = formatDecimals;
                }
                else if (fieldCultureInfo.LCID != siteCulture.LCID)
                {
                    fieldCultureInfo.NumberFormat.CurrencyDecimalDigits = CultureInfo.InvariantCulture.NumberFormat.CurrencyDecimalDigits;
                }

                // Symbol and positive and negative patterns come from the site culture, while
                // group and decimal separators stay those of the field culture.
                fieldCultureInfo.NumberFormat.CurrencySymbol = siteCulture.NumberFormat.CurrencySymbol;
                fieldCultureInfo.NumberFormat.CurrencyPositivePattern = siteCulture.NumberFormat.CurrencyPositivePattern;
                fieldCultureInfo.NumberFormat.CurrencyNegativePattern = siteCulture.NumberFormat.CurrencyNegativePattern;

                // For example, "1234.5" with Format "2", a field culture using ',' for groups and
                // '.' for decimals, and a site symbol '$' with pattern $n gives "$1,234.50".
                return number.ToString("C", fieldCultureInfo);
            }
            catch (Exception ex)
            {
                Logger.WriteWarning(ex.ToString());
                return value;
            }
        }

        private string ConvertNumber(string value)
        {
            if (_field == null)
            {
                return value;
            }
            // An LCID of 0 or below falls back to the invariant culture; the same culture is
            // passed as both converter cultures.
            CultureInfo fieldCultureInfo = _field.LCID > 0 ? new CultureInfo(_field.LCID, false) : CultureInfo.InvariantCulture;
            return NumberFieldValueConverter.ConvertToDisplayValue(value, XDocument.Parse(_field.Xml), fieldCultureInfo, fieldCultureInfo, renderForDisplayOnly: false, displayFormat: _field.Format);
        }


        private static string ConvertBoolean(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return string.Empty;
            }
            // Case-insensitive "true" or "yes" become "1" and "false" or "no" become "0"; any
            // other text passes through unchanged.
            if (value.Equals("true", StringComparison.OrdinalIgnoreCase) || value.Equals("yes", StringComparison.OrdinalIgnoreCase))
            {
                return "1";
            }

            if (value.Equals("false", StringComparison.OrdinalIgnoreCase) || value.Equals("no", StringComparison.OrdinalIgnoreCase))
            {
                return "0";
            }
            return value;
        }
        #endregion

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so setters can call this without
        /// an argument.
        /// </summary>
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
