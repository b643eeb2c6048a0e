/*
 * Event arguments with no data; no member uses the type parameter.
 */
using System;

namespace GaldaTix.Internal
{
    public class ObservableCollectionClearItems<T> : EventArgs
    {
    }
}
