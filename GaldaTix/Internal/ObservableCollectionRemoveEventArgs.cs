/*
 * Event arguments carrying only the index of a removed element, not the element itself.
 */
using System;

namespace GaldaTix.Internal
{
    public class ObservableCollectionRemoveEventArgs<T> : EventArgs
    {
        public int Index { get; private set; }

        public ObservableCollectionRemoveEventArgs(int index)
        {
            Index = index;
        }
    }
}
