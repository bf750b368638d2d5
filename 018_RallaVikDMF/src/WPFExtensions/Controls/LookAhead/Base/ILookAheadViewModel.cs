/*
 * Defines the view model behind a type-ahead picker. Callers set SearchText, run SearchAsync or
 * SearchAllAsync to fill SearchItems, and move entries into SelectedItems through the add and
 * remove methods. Items are untyped objects, so display text comes from GetItemLabel and
 * GetItemDescription.
 */
using System.Collections;
using System.Threading.Tasks;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.Base
{
    public interface ILookAheadViewModel
    {
        string SearchText { get; set; }
        string ButtonImage { get; }
        bool EnableActionButton { get; }
        bool AllowMultipleSelection { get; }
        bool Searching { get; }
        bool HasSelectedItems { get; }
        bool HasMatches { get; }
        bool HasNoMatches { get; }
        bool ShowSearchDropdown { get; set; }
        bool AllowFillInValues { get; }
        IEnumerable SelectedItems { get; }
        IEnumerable SearchItems { get; }
        Task SearchAllAsync();
        Task SearchAsync();
        void ExecuteButtonAction(object sender);
        void AddToSelectedItems(object item);
        void RemoveSelectedItem(object item);
        void AddFillInValueToSelectedItems();
        object LastOrDefaultSelectedItem();
        void ClearSearch();
        string GetItemLabel(object item);
        string GetItemDescription(object item);
    }
}
