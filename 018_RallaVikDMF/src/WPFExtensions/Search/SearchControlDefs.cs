using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Search
{
    /// <summary>
    /// Plain field control ("Optional", "BDC", "MultiCheckBox" and unknown types): one value matched
    /// against the field named by Name.
    /// </summary>
    [DataContract]
    public class DefaultSearchControlDef : SearchControlDefinition<string>
    {
        public override string ToSQL()
        {
            if (string.IsNullOrEmpty(Value))
                return "";
            return " (\"" + Name + "\" = '" + Value.Replace("'", "''") + "')";
        }

        public override string ToKeyword()
        {
            if (string.IsNullOrEmpty(Value))
                return "";
            return " " + Name + ":\"" + Value + "\" ";
        }

        public override string ValueToString()
        {
            return Value ?? "";
        }

        public override void SetDefaultValue(string value)
        {
            Value = value;
        }

        public override void Reset()
        {
            Value = string.Empty;
        }
    }

    /// <summary>
    /// A heading in the mask; it takes no input and adds nothing to the query.
    /// </summary>
    [DataContract]
    public class TextHeaderSearchControlDef : SearchControlDefinition<string>
    {
        public override bool HasValue()
        {
            return false;
        }
    }

    /// <summary>
    /// A fixed condition the user does not see; Reset keeps the value from the mask.
    /// </summary>
    [DataContract]
    public class HiddenSearchControlDef : DefaultSearchControlDef
    {
        [DataMember]
        public string DefaultValue { get; set; }

        public override void SetDefaultValue(string value)
        {
            DefaultValue = value;
            Value = value;
        }

        public override void Reset()
        {
            Value = DefaultValue;
        }
    }

    /// <summary>
    /// Yes / no / not set (null) on a boolean field; TextValue holds the mask's raw value.
    /// </summary>
    [DataContract]
    public class BooleanSearchControlDef : SearchControlDefinition<bool?>
    {
        [DataMember]
        public string TextValue { get; set; }

        public override string ToSQL()
        {
            if (Value == null)
                return "";
            return " (\"" + Name + "\" = " + (Value.Value ? "1" : "0") + ")";
        }

        public override string ToKeyword()
        {
            if (Value == null)
                return "";
            return " " + Name + "=" + (Value.Value ? "true" : "false") + " ";
        }

        public override string ValueToString()
        {
            return Value?.ToString() ?? "";
        }

        public override void SetDefaultValue(string value)
        {
            Value = bool.TryParse(value, out var b) ? b : (bool?)null;
        }

        public override void Reset()
        {
            Value = null;
        }
    }

    /// <summary>
    /// A keyword expression typed as is; it goes to the query unchanged.
    /// </summary>
    [DataContract]
    public class AdvancedBooleanSearchControlDef : DefaultSearchControlDef
    {
        public override string ToSQL()
        {
            return string.IsNullOrEmpty(Value) ? "" : " (" + Value + ")";
        }

        public override string ToKeyword()
        {
            return string.IsNullOrEmpty(Value) ? "" : " " + Value + " ";
        }
    }

    /// <summary>
    /// Drop-down: Items maps display names to values; an empty value means "any".
    /// </summary>
    [DataContract]
    public class ChoiceSearchControlDef : DefaultSearchControlDef
    {
        [DataMember]
        public Dictionary<string, string> Items { get; set; } = new Dictionary<string, string>();
    }

    /// <summary>
    /// Managed-metadata field: terms separated by ';' match any of them.
    /// </summary>
    [DataContract]
    public class TaxonomySearchControlDef : DefaultSearchControlDef
    {
        private IEnumerable<string> Terms()
        {
            return (Value ?? "").Split(';').Select(t => t.Trim()).Where(t => t.Length > 0);
        }

        public override string ToSQL()
        {
            var terms = Terms().Select(t => "\"" + Name + "\" = '" + t.Replace("'", "''") + "'").ToList();
            return terms.Count == 0 ? "" : " (" + string.Join(" OR ", terms) + ")";
        }

        public override string ToKeyword()
        {
            var terms = Terms().Select(t => Name + ":\"" + t + "\"").ToList();
            return terms.Count == 0 ? "" : " (" + string.Join(" OR ", terms) + ") ";
        }
    }

    /// <summary>
    /// Enterprise keywords field, searched like a taxonomy field.
    /// </summary>
    [DataContract]
    public class EnterpriseKeywordSearchControlDef : TaxonomySearchControlDef
    {
    }

    /// <summary>
    /// Date range: Value is "from#to" (either side may be empty). Enabled switches the condition on.
    /// </summary>
    [DataContract]
    public class DateSearchControlDef : SearchControlDefinition<string>
    {
        private bool _enabled;
        private DateTime? _from;
        private DateTime? _to;

        [DataMember]
        public bool ShowTime { get; set; }

        [DataMember]
        public bool Enabled
        {
            get { return _enabled; }
            set { _enabled = value; OnPropertyChanged(); }
        }

        public DateTime? From
        {
            get { return _from; }
            set { _from = value; OnPropertyChanged(); UpdateValue(); }
        }

        public DateTime? To
        {
            get { return _to; }
            set { _to = value; OnPropertyChanged(); UpdateValue(); }
        }

        public override string Value
        {
            get { return base.Value; }
            set
            {
                base.Value = value;
                var parts = (value ?? "").Split('#');
                _from = ParseDate(parts[0]);
                _to = parts.Length > 1 ? ParseDate(parts[1]) : null;
            }
        }

        public bool HasDateBeenInitialized()
        {
            return _from.HasValue || _to.HasValue;
        }

        public void InitializeDateToToday()
        {
            From = DateTime.Today;
            Enabled = true;
        }

        private void UpdateValue()
        {
            base.Value = Format(_from) + "#" + Format(_to);
        }

        private static DateTime? ParseDate(string s)
        {
            return DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : (DateTime?)null;
        }

        private string Format(DateTime? d)
        {
            return d?.ToString(ShowTime ? "yyyy-MM-ddTHH:mm:ss" : "yyyy-MM-dd", CultureInfo.InvariantCulture) ?? "";
        }

        public override bool HasValue()
        {
            return Enabled && HasDateBeenInitialized();
        }

        public override string ToSQL()
        {
            if (!HasValue())
                return "";
            var parts = new List<string>();
            if (_from.HasValue) parts.Add("\"" + Name + "\" >= '" + Format(_from) + "'");
            if (_to.HasValue) parts.Add("\"" + Name + "\" <= '" + Format(_to) + "'");
            return " (" + string.Join(" AND ", parts) + ")";
        }

        public override string ToKeyword()
        {
            if (!HasValue())
                return "";
            var parts = new List<string>();
            if (_from.HasValue) parts.Add(Name + ">=" + Format(_from));
            if (_to.HasValue) parts.Add(Name + "<=" + Format(_to));
            return " " + string.Join(" AND ", parts) + " ";
        }

        public override string ValueToString()
        {
            return Value ?? "";
        }

        public override void SetDefaultValue(string value)
        {
            Value = value;
            Enabled = HasDateBeenInitialized();
        }

        public override void Reset()
        {
            Value = string.Empty;
            Enabled = false;
        }
    }
}
