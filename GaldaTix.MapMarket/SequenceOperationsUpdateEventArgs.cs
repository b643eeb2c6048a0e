/*
 * Event data that carries the sequence items touched by an update; the enumerable is kept by
 * reference, so enumerating Items sees the source's state at that time.
 */
namespace GaldaTix.MapMarket
{
  using System;
  using System.Collections.Generic;

  internal sealed class SequenceOperationsUpdateEventArgs<TSequenceData> : EventArgs
    where TSequenceData : SequenceDataBase
  {
    private readonly IEnumerable<TSequenceData> items;

    public SequenceOperationsUpdateEventArgs( IEnumerable<TSequenceData> items )
    {
      this.items = items;
    }

    public IEnumerable<TSequenceData> Items
    {
      get
      {
        return items;
      }
    }
  }
}
