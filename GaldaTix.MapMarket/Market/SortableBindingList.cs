/*
 * Adds sorting to BindingList<T> so that a bound grid can sort by a column. ApplySortCore sorts
 * the underlying list in place, using a PropertyComparer<T> built from the chosen property and
 * direction. It records that state for the IsSorted, SortProperty and SortDirection queries, then
 * raises a reset so views reload.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace GaldaTix.MapMarket.Market
{
    public class SortableBindingList<T> : BindingList<T>
    {
        private bool sorted;
        private PropertyDescriptor sortProperty;
        private ListSortDirection sortDirection;

        public SortableBindingList()
        {
        }

        public SortableBindingList(IList<T> list)
            : base(list)
        {
        }

        protected override bool SupportsSortingCore
        {
            get { return true; }
        }

        protected override bool IsSortedCore
        {
            get { return sorted; }
        }

        protected override ListSortDirection SortDirectionCore
        {
            get { return sortDirection; }
        }

        protected override PropertyDescriptor SortPropertyCore
        {
            get { return sortProperty; }
        }

        protected override void ApplySortCore(PropertyDescriptor prop, ListSortDirection direction)
        {
            // Sorting works only when the wrapped storage is a List<T>, as the parameterless
            // constructor gives. Storage of another kind, such as an array passed to the other
            // constructor, is left unsorted and IsSorted reports false.
            var list = Items as List<T>;
            if (list != null)
            {
                var comparer = new PropertyComparer<T>(prop, direction);
                list.Sort(comparer);
                sorted = true;
                sortProperty = prop;
                sortDirection = direction;
                // A Reset with index -1 tells bound controls to reread the whole list, since every
                // position may have changed.
                OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
            }
            else
            {
                sorted = false;
            }
        }

        protected override void RemoveSortCore()
        {
            // Only the flag is cleared: the items keep the order the last sort gave them.
            sorted = false;
        }
    }
}
