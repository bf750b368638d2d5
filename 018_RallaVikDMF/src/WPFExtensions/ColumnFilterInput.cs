/*
 * Holds one filter entry's text and match type for binding, and raises change notifications so
 * bound views refresh. Setting Text notifies Text and the two values derived from it. Setting
 * Choice notifies only those derived values. When a Choice with an empty Value has a DisplayValue
 * equal to Text, the input holds that empty choice: DateText then reads blank and AppliedValue
 * yields the choice's Value.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace RallaVik.DMF.WPFExtensions
{
    public class ColumnFilterInput : INotifyPropertyChanged
    {
        private string _text = string.Empty;
        private ColumnFilterMatchType _matchType;
        private bool _isMatchTypeListOpen;
        private bool _isLast;
        private ColumnFilterChoice _choice;

        public ColumnFilterInput(string text = null, ColumnFilterMatchType matchType = ColumnFilterMatchType.Contains)
        {
            Text = text;
            MatchType = matchType;
        }

        public string Text
        {
            get => _text;
            set
            {
                // Null is stored as empty, so Text is never null and IsEmpty treats a null write
                // as empty.
                _text = value ?? string.Empty;
                OnPropertyChanged(nameof(Text));
                // HoldsEmptyChoice and DateText are computed from Text, so bound targets must be
                // told that they changed too.
                OnPropertyChanged(nameof(HoldsEmptyChoice));
                OnPropertyChanged(nameof(DateText));
            }
        }

        public ColumnFilterMatchType MatchType
        {
            get => _matchType;
            set
            {
                _matchType = value;
                OnPropertyChanged(nameof(MatchType));
            }
        }

        public bool IsMatchTypeListOpen
        {
            get => _isMatchTypeListOpen;
            set
            {
                _isMatchTypeListOpen = value;
                OnPropertyChanged(nameof(IsMatchTypeListOpen));
            }
        }

        public bool IsLast
        {
            get => _isLast;
            set
            {
                _isLast = value;
                OnPropertyChanged(nameof(IsLast));
            }
        }

        internal ColumnFilterChoice Choice
        {
            get => _choice;
            set
            {
                _choice = value;
                OnPropertyChanged(nameof(HoldsEmptyChoice));
                OnPropertyChanged(nameof(DateText));
            }
        }

        /// <summary>
        /// Example: Choice with Value "" and DisplayValue "X" plus Text "X" gives true; changing
        /// Text to "Y" makes it false.
        /// </summary>
        public bool HoldsEmptyChoice => Choice != null && string.IsNullOrEmpty(Choice.Value) &&
                                        string.Equals(Choice.DisplayValue, Text, StringComparison.Ordinal);

        public string DateText
        {
            get => HoldsEmptyChoice ? string.Empty : Text;
            set
            {
                // A bound control writing back the blank it was shown must not replace Text, or
                // the empty choice would stop matching.
                if (HoldsEmptyChoice && string.IsNullOrEmpty(value))
                {
                    return;
                }
                Text = value;
            }
        }

        internal bool IsEmpty => string.IsNullOrWhiteSpace(Text);

        internal string AppliedValue
        {
            get
            {
                // Text equal to either the display text or the raw value maps to Value; the
                // comparison is ordinal, so a case difference falls through to Text.
                if (Choice != null && (string.Equals(Choice.DisplayValue, Text, StringComparison.Ordinal) ||
                                       string.Equals(Choice.Value, Text, StringComparison.Ordinal)))
                {
                    return Choice.Value;
                }

                return Text;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName= null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
