/*
 * Keeps a set of distinct strings behind the ICollection<string> interface and tracks Count
 * separately. Each string is a dictionary key mapped to a list that holds that string. Adding,
 * looking up and removing all go through GetStrings, which returns the stored list or a new empty
 * one. Count changes only when a string is actually added or removed, and Clear resets it.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace GaldaTix.MapMarket
{
	/// <summary>
	/// Множество строк.
	/// </summary>
	public sealed class StringSet : ICollection<string>
	{
		#region ICollection<string> Members

		/// <summary>
		/// Adding a string that is already present leaves both the set and Count unchanged.
		/// </summary>
		public void Add(string item)
		{
			AddIfNotPresent(item);
		}

		void ICollection<string>.Add(string item)
		{
			AddIfNotPresent(item);
		}

		void ICollection<string>.Clear()
		{
			stringSet.Clear();
			Count = 0;
		}

		/// <summary>
		/// Stops at the first missing string and returns true for an empty sequence.
		/// </summary>
		public bool ContainsAll(IEnumerable<string> elements)
		{
			foreach (string item in elements)
				if (!Contains(item))
					return false;

			return true;
		}

		/// <summary>
		/// An absent string gets a new empty list, so both tests fail and the result is false.
		/// </summary>
		public bool Contains(string item)
		{
			List<string> strings = GetStrings(item);
			return (strings.Count == 1) || (strings.Contains(item));
		}

		public void CopyTo(string[] array, int arrayIndex)
		{
			CopyTo(array, arrayIndex, Count);
		}

		/// <summary>
		/// Copies at most count strings in enumeration order, starting at arrayIndex. For example,
		/// with array length 5 and arrayIndex 3, count can be at most 2; count 3 throws because 3
		/// &gt; 5 - 3.
		/// </summary>
		public void CopyTo(string[] array, int arrayIndex, int count)
		{
			if (array == null)
				throw new ArgumentNullException("array");
			if (arrayIndex < 0)
				throw new ArgumentNullException("arrayIndex", "value must be not negative.");
			if (count < 0)
				throw new ArgumentNullException("count", "value must be not negative.");
			if (arrayIndex > array.Length || count > array.Length - arrayIndex)
				throw new ArgumentException("array length too small.");

			int index = 0;
			foreach (string item in this)
			{
				if (index == count)
					break;
				array[index + arrayIndex] = item;
				++index;
			}
		}

		/// <summary>
		/// Количество строк в множестве.
		/// </summary>
		public int Count { get; private set; }

		bool ICollection<string>.IsReadOnly
		{
			get { return false; }
		}

		/// <summary>
		/// The key is removed once its list is empty, so enumeration and Contains no longer see it.
		/// Count falls only when a string was really removed.
		/// </summary>
		public bool Remove(string item)
		{
			List<string> strings = GetStrings(item);
			if (!strings.Remove(item))
				return false;
			if (strings.Count == 0)
				stringSet.Remove(item);
			--Count;
			return true;
		}

		public IEnumerator<string> GetEnumerator()
		{
			foreach (KeyValuePair<string, List<string>> pair in stringSet)
				foreach (string s in pair.Value)
					yield return s;
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		#endregion

		private readonly Dictionary<string, List<string>> stringSet = new Dictionary<string, List<string>>();

		/// <summary>
		/// For a new string, the empty list is stored under the key before the string is added to
		/// it. If the list already holds the string, the method returns early and Count is not
		/// touched.
		/// </summary>
		private void AddIfNotPresent(string item)
		{
			List<string> strings = GetStrings(item);
			if (strings.Count == 0)
				stringSet[item] = strings;
			else if (strings.Contains(item))
				return;
			strings.Add(item);
			++Count;
		}

		/// <summary>
		/// With the default comparer, lookups are case-sensitive, and a null item makes TryGetValue
		/// throw ArgumentNullException.
		/// </summary>
		private List<string> GetStrings(string item)
		{
			List<string> strings;
			if (stringSet.TryGetValue(item, out strings))
				return strings;
			return new List<string>();
		}
	}
}
