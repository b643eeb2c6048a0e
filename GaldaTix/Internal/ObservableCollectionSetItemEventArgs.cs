/*
 * Event arguments for a replaced element, carrying its index and the new value but not the old
 * one; both are fixed at construction.
 */
using System;

namespace GaldaTix.Internal
{
    public class ObservableCollectionSetItemEventArgs<T> : EventArgs
    {
        public int Index { get; private set; }
        public T NewItem { get; private set; }

        public ObservableCollectionSetItemEventArgs(int index, T newItem)
        {
            Index = index;
            NewItem = newItem;
        }
    }
}
