/*
 * Base for bindable collections of TableItem records that a subclass loads from MarketDB in Fill.
 * Refresh clears the list and calls Fill, and the constructor does so at once unless told not to.
 * Every insert, replace, remove and clear also updates an Id-to-record dictionary, so GetById
 * answers without a scan, while Find walks the list. Change notifications are dropped, not queued,
 * while a group operation is open or between BeginInit and EndInit. The outermost
 * EndGroupOperation then raises one reset.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Market
{
    /// <summary>
    /// Таблица, общий класс для мастера каждой таблицы.
    /// </summary>
    /// <typeparam name="T">Тип, представляющий запись</typeparam>
    public abstract class Table<T> : SortableBindingList<T>, ITypedList, ISupportInitialize, IDisposable
        where T : TableItem
    {
        private string name;
        /// <summary>
        /// Nesting depth of BeginGroupOperation calls; notifications pass only while it is zero.
        /// </summary>
        private int groupOperationCount;
        /// <summary>
        /// Set by BeginInit and cleared by EndInit; while true, every ListChanged notification is
        /// discarded.
        /// </summary>
        private bool initializing;

        /// <summary>
        /// Обработчик наполнения таблицы.
        /// Сброшены коллекции, остальное на усмотрение каждого класса.
        /// </summary>
        protected abstract void Fill();

        /// <summary>
        /// Доступ к базе данных.
        /// </summary>
        protected MarketDB MarketDB { get; private set; }

        /// <summary>
        /// Runs once for each closed type Table&lt;X&gt;, before its first use, so the provider is
        /// registered before GetItemProperties asks TypeDescriptor for T's properties.
        /// </summary>
        static Table()
        {
            TypeDescriptor.AddProvider(new TableItemTypeDescriptionProvider(), typeof(TableItem));
        }

        /// <summary>
        /// Создает таблицу.
        /// </summary>
        /// <param name="marketDb">Объект базы данных</param>
        /// <param name="name">Имя таблицы</param>
        protected Table(MarketDB marketDb, string name)
            : this(marketDb, name, true)
        {
        }

        /// <summary>
        /// Field initializers run before the constructor body, so the dictionary exists when the
        /// constructor's Refresh fills the table. With duplicate Ids, the record inserted or set
        /// last owns the entry.
        /// </summary>
        readonly Dictionary<int, T> idToItem = new Dictionary<int,T>();

        /// <summary>
        /// Создает таблицу.
        /// </summary>
        /// <param name="marketDb">Объект базы данных</param>
        /// <param name="fill">Признак заполнения таблицы при создании</param>
        protected Table(MarketDB marketDb, string name, bool fill)
        {
            if (marketDb == null) throw new ArgumentNullException("marketDb");
            if (name == null) throw new ArgumentNullException("name");
            MarketDB = marketDb;
            this.name = name;
            // Fill is called here, before a derived class's constructor body has run. A subclass
            // whose Fill needs state set in its own constructor should pass false and call Refresh
            // itself.
            if (fill)
            {
                Refresh();
            }
        }

        ~Table()
        {
            Dispose(false);
        }

        /// <summary>
        /// Имя коллекции - по умолчанию используется имя класса, таблицы, но рекомендуется переопределять.
        /// </summary>
        public string Name
        {
            get
            {
                // The constructor rejects null, but the setter accepts null or empty; both make
                // Name fall back to the runtime class name.
                if (string.IsNullOrEmpty(name))
                {
                    return GetType().Name;
                }
                return name;
            }
            set
            {
                if (value != name)
                {
                    name = value;
                }
            }
        }

        public bool IsGroupOperation
        {
            get { return groupOperationCount != 0; }
        }

        public T Find(Predicate<T> match)
        {
            if (match == null) throw new ArgumentNullException("match");

            // Walks the current list order, which a sort may have changed, and returns the first
            // match. It returns null when nothing matches or the list is empty.
            for (int i = 0; i < Count; i++)
            {
                if (match(this[i])) return this[i];
            }

            return null;
        }

        /// <summary>
        /// Обновляет содержимое списка.
        /// </summary>
        public virtual void Refresh()
        {
            // Clear goes through ClearItems, so the Id dictionary is emptied together with the
            // list before Fill adds records again.
            Clear();
            Fill();
        }

        /// <summary>
        /// Начало пакетной операции.
        /// </summary>
        public void BeginGroupOperation()
        {
            groupOperationCount++;
        }
        /// <summary>
        /// Окончание пакетной операции.
        /// </summary>
        public void EndGroupOperation()
        {
            // Calls nest. Begin, Begin, End leaves the count at 1 and returns; the next End brings
            // it to 0 and resets bindings. An End with the count already at 0 still resets.
            if (groupOperationCount != 0)
            {
                groupOperationCount--;
                if (groupOperationCount != 0) 
                    return;
            }

            // One Reset notification stands in for all the changes dropped during the batch; it is
            // still discarded if BeginInit is in effect.
            ResetBindings();
        }

        protected override void OnListChanged(ListChangedEventArgs e)
        {
            // Suppressed events are lost rather than buffered, so bound views catch up only
            // through the reset from EndGroupOperation or an explicit refresh.
            if (groupOperationCount == 0 && !initializing)
            {
                base.OnListChanged(e);
            }
        }

        /// <summary>
        /// Возвращает запись, соответствующую указанному Ид.
        /// </summary>
        /// <param name="id">Идентификатор</param>
        /// <returns>соответствующая запись, или пустая ссылка (null), если не найдена</returns>
        public T GetById(int id)
        {
            T item;
            // A dictionary lookup by Id, independent of list order or sorting; null when no record
            // has that Id.
            if (idToItem.TryGetValue(id, out item))
            {
                return item;
            }
            return null;
        }
        /// <summary>
        /// Empty hook for subclasses. Dispose calls it with true and the finalizer with false; in
        /// the false case, other managed objects should not be touched.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
        }

        protected override void InsertItem(int index, T item)
        {
            base.InsertItem(index, item);
            // Indexing by Id after the base insert keeps the dictionary and the list in step for
            // every added record.
            idToItem[item.Id] = item;
        }

        protected override void RemoveItem(int index)
        {
            // The Id is read before the base removal, because afterwards this[index] refers to the
            // next record.
            idToItem.Remove(this[index].Id);
            base.RemoveItem(index);
        }

        protected override void ClearItems()
        {
            idToItem.Clear();
            base.ClearItems();
        }

        protected override void SetItem(int index, T item)
        {
            // The old entry is removed first, then the new record is added. A replacement with the
            // same Id, say 5, therefore leaves entry 5 pointing at the new record.
            idToItem.Remove(this[index].Id);
            base.SetItem(index, item);
            idToItem[item.Id] = item;
        }
        #region ITypedList implementation

        PropertyDescriptorCollection ITypedList.GetItemProperties(PropertyDescriptor[] listAccessors)
        {
            // Only properties marked browsable are returned, taken from T's type through
            // TypeDescriptor with the registered provider, so columns can be built even when the
            // list is empty.
            return TypeDescriptor.GetProperties(typeof(T), new Attribute[] { BrowsableAttribute.Yes });
        }

        string ITypedList.GetListName(PropertyDescriptor[] listAccessors)
        {
            return typeof(T).Name;
        }

        #endregion

        #region ISupportInitialize members

        public void BeginInit()
        {
            initializing = true;
        }

        public void EndInit()
        {
            // Ending initialization raises no notification; changes made while it was set reach
            // bound views only after a later reset.
            initializing = false;
        }
        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            // The finalizer would only repeat Dispose(false), so it is skipped once Dispose has
            // run.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
