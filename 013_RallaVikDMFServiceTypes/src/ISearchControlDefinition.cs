/*
 * Defines a search control that holds a value, can reset or take a default, renders itself as
 * keyword text or SQL, and raises property-change notifications.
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
