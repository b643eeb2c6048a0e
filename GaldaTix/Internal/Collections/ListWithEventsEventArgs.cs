using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;

namespace GaldaTix.Internal.Collections
{
	/// <summary>
	/// Represents data for the <see cref="ListWithEvents{T}.CollectionChanged"/> event.
	/// </summary>
	/// <typeparam name="T">Type of items in collection.</typeparam>
	public class ListWithEventsEventArgs<T> : EventArgs
	{
		/// <summary>
		/// Action and items are fixed at construction; there are no setters.
		/// </summary>
		private ListWithEventsChangeAction _action;
		private ReadOnlyCollection<T> _items;

		/// <summary>
		/// Initializes a new instance of the <see cref="ListWithEventsEventArgs{T}"/> class.
		/// </summary>
		/// <param name="action">One of <see cref="ListWithEventsChangeAction"/> values, indicating what has happened.</param>
		/// <param name="items">The items where changes occured for <see cref="Items"/></param>
		public ListWithEventsEventArgs(ListWithEventsChangeAction action, IList<T> items)
		{
			_action = action;
			// ReadOnlyCollection wraps items without copying, so Items reflects later changes to
			// that list. A null list throws ArgumentNullException.
			_items	= new ReadOnlyCollection<T>(items);
		}

		/// <summary>
		/// Gets a <see cref="ListWithEventsChangeAction"/> which specifies what action, made on <see cref="ListWithEvents{T}"/>.
		/// </summary>
		public ListWithEventsChangeAction Action
		{
			get { return _action; }
		}

		/// <summary>
		/// Gets a <see cref="ReadOnlyCollection{T}"/> which specifies what items was changed, involved into <see cref="Action"/>
		/// </summary>
		public ReadOnlyCollection<T> Items
		{
			get { return _items; }
		}
	}
}
