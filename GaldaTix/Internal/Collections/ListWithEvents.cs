using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;

namespace GaldaTix.Internal.Collections
{
	/// <summary>
	/// Представляет строго-типизированную коллекцию <see cref="object"/>ов с поддержкой события <see cref="CollectionChanged"/>.
	/// </summary>
	/// <typeparam name="T">Тип <see cref="object"/>ов в коллекции.</typeparam>
	public class ListWithEvents<T> : Collection<T>
	{
		/// <summary>
		/// Задействует событие <see cref="CollectionChanged"/>.
		/// </summary>
		public event EventHandler<ListWithEventsEventArgs<T>> CollectionChanged;


		/// <summary>
		/// Реализует операцию для каждого элемента списка.
		/// </summary>
		/// <param name="action">Делегат <see cref="System.Action{T}"/>, который реализует метод(ы), которые будут выполнены для каждого элемента данного списка.</param>
		/// <exception cref="ArgumentNullException">Параметер <b>action</b> не задан.</exception>
		public void ForEach(Action<T> action)
		{
			if(action == null)
				throw new ArgumentNullException("action");

			// Items is read directly, so no events fire. Count is re-read on each pass, so items
			// the action adds are visited too.
			for(int i = 0 ; i < Items.Count ; i++)
				action(Items[i]);
		}

		/// <summary>
		/// Добавляет набор элементов в конец <see cref="System.Collections.ObjectModel.Collection{T}"/>, задействуя событие <see cref="CollectionChanged"/>.
		/// </summary>
		/// <param name="collection">Набор елементов, добавляемый в конец данной коллекции.</param>
		/// <exception cref="ArgumentNullException">Если параметр <i>collection</i> <b>равен null</b>.</exception>
		public void AddRange(IEnumerable<T> collection)
		{
			// Using Count as the index appends.
			InsertRange(Count, collection);
		}

		/// <summary>
		/// Вставляет набор элементов в <see cref="System.Collections.ObjectModel.Collection{T}"/> в указанное местоположение, задействуя событие <see cref="CollectionChanged"/>.
		/// </summary>
		/// <param name="index">Нулевой индекс, свидетельствующий о том, куда именно следует добавить <paramref name="collection"/>.</param>
		/// <param name="collection">Набор елементов, добавляемый в коллекцию.</param>
		/// <exception cref="ArgumentNullException">Если параметр <i>collection</i> <b>равен null</b>.</exception>
		/// <exception cref="ArgumentOutOfRangeException">Если параметр <i>index</i> отрицательный или <i>больше</i> размера коллекции.</exception>
		public void InsertRange(int index, IEnumerable<T> collection)
		{
			if(collection == null)
				throw new ArgumentNullException("collection");

			if(index < 0 || index > Count)
				throw new ArgumentOutOfRangeException("index");

			// base.InsertItem skips the override, so there is no per-item event and one Added
			// event covers the batch. index++ keeps the source order.
			List<T> items = new List<T>(collection);
			using(IEnumerator<T> @enum = items.GetEnumerator())
				while(@enum.MoveNext())
					base.InsertItem(index++, @enum.Current);

			// The event's item list is the same materialized list that was inserted. An
			// empty sequence still raises an Added event with no items.
			RaiseCollectionChanged(ListWithEventsChangeAction.Added, items);
		}

		/// <summary>
		/// Возвращает оболочку <see cref="System.Collections.ObjectModel.ReadOnlyCollection{T}"/>, предназначенную только для чтения, для данного экземпляра <see cref="ListWithEvents{T}"/>.
		/// </summary>
		public new ReadOnlyCollection<T> AsReadOnly()
		{
			// The wrapper is over this collection, not a copy, so it shows later changes.
			return new ReadOnlyCollection<T>(this);
		}

		/// <summary>
		/// Inserts an item into the <see cref="System.Collections.ObjectModel.Collection{T}"/> at the specified index,
		/// with <see cref="CollectionChanged"/> event raising.
		/// </summary>
		/// <param name="index">The zero-based index at which <paramref name="item"/> should be inserted.</param>
		/// <param name="item">The object to insert. The value can be null for reference types.</param>
		protected override void InsertItem(int index, T item)
		{
			base.InsertItem(index, item);
			// Added is raised after the item is stored; Add and Insert both come through here.
			RaiseCollectionChanged(ListWithEventsChangeAction.Added, new T[] { item });
		}

		/// <summary>
		/// Removes all items from the <see cref="System.Collections.ObjectModel.Collection{T}"/>,
		/// with <see cref="CollectionChanged"/> event raising.
		/// </summary>
		protected override void ClearItems()
		{
			// Raised before clearing so handlers can still read the items; the live Items list is
			// passed, not a copy. Clearing an empty list still raises Remove with no items.
			RaiseCollectionChanged(ListWithEventsChangeAction.Remove, this.Items);
			base.ClearItems();
		}

		/// <summary>
		/// Removes the item at the specified index of the <see cref="System.Collections.ObjectModel.Collection{T}"/>,
		/// with <see cref="CollectionChanged"/> event raising.
		/// </summary>
		/// <param name="index">The zero-based index of the element to remove.</param>
		protected override void RemoveItem(int index)
		{
			// Raised before removal so the removed item is still at index.
			RaiseCollectionChanged(ListWithEventsChangeAction.Remove, new T[] { base[index] });
			base.RemoveItem(index);
		}

		/// <summary>
		/// Replaces the element at the specified index.
		/// </summary>
		/// <param name="index">The zero-based index of the element to replace.</param>
		/// <param name="item">The new value for the element at the specified index. The value can be null for reference types.</param>
		protected override void SetItem(int index, T item)
		{
			// A replacement is reported as Remove of the old item and then Added of the new one.
			// Both are raised before the new item is stored, so handlers still see the old item at
			// index.
			RaiseCollectionChanged(ListWithEventsChangeAction.Remove, new T[] { base[index] });
			RaiseCollectionChanged(ListWithEventsChangeAction.Added, new T[] { item });
			base.SetItem(index, item);
		}

		/// <summary>
		/// Event arguments are created only when there are subscribers.
		/// </summary>
		private void RaiseCollectionChanged(ListWithEventsChangeAction action, IList<T> item)
		{
			if(CollectionChanged != null)
				CollectionChanged(this, new ListWithEventsEventArgs<T>(action, item));
		}
	}
}
