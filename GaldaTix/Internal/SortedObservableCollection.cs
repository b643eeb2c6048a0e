/*
 * Keeps items in ascending CompareTo order. On insert it ignores the requested index and finds one
 * by binary search, so both Add and Insert place the item in sorted position. The list constructor
 * adds its items one by one along that same path.
 */
using System;
using System.Collections.Generic;

namespace GaldaTix.Internal
{
	public class SortedObservableCollection<T> : ObservableCollection<T>
		where T : IComparable
	{
		public SortedObservableCollection()
		{
		}

		public SortedObservableCollection(IList<T> list)
		{
			foreach (T item in list) {
				Add(item);
			}
		}

		protected override void InsertItem(int index, T item)
		{
			index = GetSortedIndex(0, Count, item);
			base.InsertItem(index, item);
		}

		/// <summary>
		/// Searches the range [lo, lo+count). Example: items 1, 3, 5 and inserting 4: med = 1 (3),
		/// 4 &gt; 3, so recurse(1, 2); med = 2 (5), 4 &lt; 5, so recurse(1, 1); 4 &gt;= 3 gives
		/// index 2.
		/// </summary>
		int GetSortedIndex(int lo, int count, T item)
		{
			if (count == 0) {
				return lo;
			}

			if (count == 1) {
				return (item.CompareTo(this[lo]) >= 0) ? lo + 1 : lo;
			}

			int med = lo + count / 2;

			if (item.CompareTo(this[med]) == 0) {
				return med;
			}
			
			if (item.CompareTo(this[med]) >= 0) {
				return GetSortedIndex(med, count - (med - lo), item);
			}
			else {
				return GetSortedIndex(lo, med - lo, item);
			}
		}

		protected override void SetItem(int index, T item)
		{
			base.SetItem(index, item);
		}

		protected override void RemoveItem(int index)
		{
			base.RemoveItem(index);
		}

		protected override void ClearItems()
		{
			base.ClearItems();
		}
	}
}
