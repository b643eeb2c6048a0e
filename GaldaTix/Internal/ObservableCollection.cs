using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;

namespace GaldaTix.Internal
{
    /// <summary>
    /// Представляет наблюдаемую коллекцию общего типа (начиная с .NET 4.0 такой тип есть в FW). Оригинал
    /// <see cref="System.Collections.ObjectModel.ObservableCollection{T}"/>.
    /// </summary>
    public class ObservableCollection<T> : Collection<T>
    {
        /// <summary>
        /// Explicit delegate fields so that add and remove can be synchronized on the instance.
        /// </summary>
        private EventHandler<ObservableCollectionInsertEventArgs<T>> insertingItem;
        private EventHandler<ObservableCollectionInsertEventArgs<T>> insertedItem;
        private EventHandler<ObservableCollectionSetItemEventArgs<T>> settingItem;
        private EventHandler<ObservableCollectionSetItemEventArgs<T>> settedItem;
        private EventHandler<ObservableCollectionRemoveEventArgs<T>> removingItem;
        private EventHandler<ObservableCollectionRemoveEventArgs<T>> removedItem;
        private EventHandler<ObservableCollectionClearItems<T>> clearingItems;
        private EventHandler<ObservableCollectionClearItems<T>> clearedItems;

        #region События

        /// <summary>
        /// Происходит перед вставкой элемента.
        /// </summary>
        public event EventHandler<ObservableCollectionInsertEventArgs<T>> InsertingItem
        {
            // Synchronized locks on this, so outside code that locks the collection blocks
            // subscription.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this.insertingItem += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this.insertingItem -= value; }
        }

        /// <summary>
        /// Происходит после вставки элемента.
        /// </summary>
        public event EventHandler<ObservableCollectionInsertEventArgs<T>> InsertedItem
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this.insertedItem += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this.insertedItem -= value; }
        }
        
        /// <summary>
        /// Происходит перед присваиванием нового элемента.
        /// </summary>
        public event EventHandler<ObservableCollectionSetItemEventArgs<T>> SettingItem
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this.settingItem += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this.settingItem -= value; }
        }

        /// <summary>
        /// Происходит после присваивания нового элемента.
        /// </summary>
        public event EventHandler<ObservableCollectionSetItemEventArgs<T>> SettedItem
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this.settedItem += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this.settedItem -= value; }
        }

        /// <summary>
        /// Происходит перед удалением элемента из коллекции.
        /// </summary>
        public event EventHandler<ObservableCollectionRemoveEventArgs<T>> RemovingItem
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this.removingItem += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this.removingItem -= value; }
        }

        /// <summary>
        /// Происходит после удаления элемента из коллекции.
        /// </summary>
        public event EventHandler<ObservableCollectionRemoveEventArgs<T>> RemovedItem
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this.removedItem += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this.removedItem -= value; }
        }

        /// <summary>
        /// Происходит перед очисткой коллекции.
        /// </summary>
        public event EventHandler<ObservableCollectionClearItems<T>> ClearingItems
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this.clearingItems += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this.clearingItems -= value; }
        }

        /// <summary>
        /// Происходит после очистки коллекции.
        /// </summary>
        public event EventHandler<ObservableCollectionClearItems<T>> ClearedItems
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this.clearedItems += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this.clearedItems -= value; }
        }

        #endregion
  
        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="ObservableCollection{T}"/>.
        /// </summary>
        public ObservableCollection()
        {
        }                   

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="ObservableCollection{T}"/> , 
        /// содержащий элементы, скопированные из указанного списка.
        /// </summary>
        /// <param name="list">Список, из которого в коллекцию копируются элементы.</param>
        /// <exception cref="ArgumentNullException">
        /// Параметр <paramref name="list"/> имеет значение <see langword="null" />.
        /// </exception>
        public ObservableCollection(IList<T> list)
            : base(new List<T>(list))
        {
        }

        /// <summary>
        /// Вставляет элемент в список <see cref="Collection{T}"/> в указанный 
        /// индекс. 
        /// </summary> 
        /// <param name="index">Отсчитываемый от нуля индекс, 
        /// по которому следует вставить 
        /// <paramref name="item"/>.</param>
        /// <param name="item">Объект, вставляемый в коллекцию.</param>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Параметр <paramref name="index"/> меньше нуля.<br/> 
        /// -или- <br/> 
        /// <paramref name="index"/> больше значения свойства <see cref="Collection{T}.Count"/>.
        /// </exception>
        protected override void InsertItem(int index, T item)
        {
            // The Inserting handlers run first; if one throws, the item is not inserted and
            // Inserted is not raised.
            OnInsertingItem(index, item);
            base.InsertItem(index, item);
            OnInsertedItem(index, item);
        }

        /// <summary>
        /// Удаляет все элементы коллекции <see cref="Collection{T}"/>. 
        /// </summary>
        protected override void ClearItems()
        {
            // ClearItems runs even on an empty collection, so both clear events fire then as well.
            OnClearingItems();
            base.ClearItems();
            OnClearedItems();
        }

         /// <summary>
        /// Удаляет из <see cref="Collection{T}" /> элемент, находящийся 
        /// по указанному индексу.
        /// </summary> 
        /// <param name="index">Отсчитываемый от нуля индекс удаляемого 
        /// элемента.</param>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Параметр <paramref name="index"/> меньше нуля. <br/> 
        /// -или- <br/> 
        /// <paramref name="index"/> больше или равен
        /// <see cref="Collection{T}.Count"/>.
        /// </exception>
        protected override void RemoveItem(int index) 
        { 
            // Remove events carry only the index, so the removed item has to be read in
            // RemovingItem while it is still there.
            OnRemovingItem(index); 
            base.RemoveItem(index);
            OnRemovedItem(index);
        }

        protected override void SetItem(int index, T item) 
        {
            // Set events carry the new item; the old value can be read from this[index] only in
            // SettingItem.
            OnSettingItem(index, item);
            base.SetItem(index, item);
            OnSettedItem(index, item);
        }

        #region EventHandler method: On..Item

        protected virtual void OnInsertingItem(int index, T item)
        {
            // The field is read again for the call, so a handler removed on another thread between
            // the check and the call can leave it null.
            if (insertingItem != null)
                insertingItem(this, new ObservableCollectionInsertEventArgs<T>(index, item));
        }

        protected virtual void OnInsertedItem(int index, T item)
        {
            if (insertedItem != null)
                insertedItem(this, new ObservableCollectionInsertEventArgs<T>(index, item));
        }

        protected virtual void OnSettingItem(int index, T item)
        {
            if (settingItem != null)
                settingItem(this, new ObservableCollectionSetItemEventArgs<T>(index, item));
        }

        protected virtual void OnSettedItem(int index, T item)
        {
            if (settedItem != null)
                settedItem(this, new ObservableCollectionSetItemEventArgs<T>(index, item));
        }

        protected virtual void OnRemovingItem(int index)
        {
            if (removingItem != null)
                removingItem(this, new ObservableCollectionRemoveEventArgs<T>(index));
        }

        protected virtual void OnRemovedItem(int index)
        {
            if (removedItem != null)
                removedItem(this, new ObservableCollectionRemoveEventArgs<T>(index));
        }

        protected virtual void OnClearingItems()
        {
            if (clearingItems != null)
                clearingItems(this, new ObservableCollectionClearItems<T>());
        }

        protected virtual void OnClearedItems()
        {
            if (clearedItems != null)
                clearedItems(this, new ObservableCollectionClearItems<T>());
        }

        #endregion
        
    }
}
