using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// A BindingList that can be sorted by a property, so a bound DataGridView sorts on header clicks.
    /// </summary>
    public class ExtendedBindingList<T> : BindingList<T>
    {
        private bool _isSorted;
        private PropertyDescriptor _sortProperty;
        private ListSortDirection _sortDirection;

        public ExtendedBindingList()
        {
        }

        public ExtendedBindingList(IList<T> list) : base(list)
        {
        }

        protected override bool SupportsSortingCore => true;

        protected override bool IsSortedCore => _isSorted;

        protected override PropertyDescriptor SortPropertyCore => _sortProperty;

        protected override ListSortDirection SortDirectionCore => _sortDirection;

        protected override void ApplySortCore(PropertyDescriptor prop, ListSortDirection direction)
        {
            var comparer = Comparer.Default;
            var sorted = direction == ListSortDirection.Ascending
                ? Items.OrderBy(i => prop.GetValue(i), Comparer<object>.Create(comparer.Compare)).ToList()
                : Items.OrderByDescending(i => prop.GetValue(i), Comparer<object>.Create(comparer.Compare)).ToList();

            var raise = RaiseListChangedEvents;
            RaiseListChangedEvents = false;
            ClearItems();
            foreach (var item in sorted) Add(item);
            RaiseListChangedEvents = raise;

            _sortProperty = prop;
            _sortDirection = direction;
            _isSorted = true;
            OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
        }

        protected override void RemoveSortCore()
        {
            _isSorted = false;
            _sortProperty = null;
        }
    }
}
