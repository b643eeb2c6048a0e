/*
 * Event arguments carrying the position and the item of an insertion; only the constructor sets
 * them.
 */
using System;

namespace GaldaTix.Internal
{
    public class ObservableCollectionInsertEventArgs<T> : EventArgs
    {
        public int Index { get; private set; }
        public T Item { get; private set; }

        public ObservableCollectionInsertEventArgs(int index, T item)
        {
            Index = index;
            Item = item;
        }
    }
}
