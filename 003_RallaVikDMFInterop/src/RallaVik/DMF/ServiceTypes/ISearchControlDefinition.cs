/*
 * Describes one search field as an object that raises change notifications, with string settings,
 * a value that can be defaulted, tested and cleared, and SQL and keyword renderings.
 */
using System.ComponentModel;

namespace RallaVik.DMF.ServiceTypes
{
    public interface ISearchControlDefinition
    {
        string DisplayName { get; set; }
        bool HasValue();
        string MatchType { get; set; }
        string Name { get; set; }
        /// <summary>
        /// This is public, so callers as well as implementers can raise PropertyChanged.
        /// </summary>
        void OnPropertyChanged(PropertyChangedEventArgs e);
        event PropertyChangedEventHandler PropertyChanged;
        void Reset();
        string SearchPredicate { get; set; }
        void SetDefaultValue(string value);
        string ToKeyword();
        string ToSQL();
        string Type { get; set; }
        string ValueToString();
    }
}
