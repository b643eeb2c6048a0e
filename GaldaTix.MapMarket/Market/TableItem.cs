/*
 * Base for table rows keyed by an integer Id. It gives them property-change notification that
 * BeginInit/EndInit can silence, and a dispose pattern that subclasses extend by overriding
 * Dispose(bool).
 */
using System.ComponentModel;

namespace GaldaTix.MapMarket.Market
{
  [TypeDescriptionProvider(typeof(TableItem))]
  public class TableItem : ISupportInitialize, INotifyPropertyChanged, System.IDisposable
  {
    /// <summary>
    /// True between BeginInit and EndInit; while set, NotifyPropertyChanged returns without raising
    /// the event.
    /// </summary>
    private bool initialization;

    /// <summary>
    /// Идентификатор в таблице, для складских единиц он же и одновременно и код склада
    /// </summary>
    [Browsable(false)]
    public int Id { get; private set; }

    public TableItem(int id)
    {
      Id = id;
    }

    /// <summary>
    /// The finalizer passes false, so overrides skip managed cleanup; Dispose() passes true and
    /// then suppresses this finalizer.
    /// </summary>
    ~TableItem()
    {
      Dispose(false);
    }

    protected void NotifyPropertyChanged(string propertyName)
    {
      // Changes made while initializing are dropped, not queued, so EndInit raises nothing for
      // them.
      if (initialization)
      {
        return;
      }
      if (PropertyChanged != null)
      {
        PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
      }
    }



    #region IDisposable members

    protected PropertyDescriptorCollection properties;

    protected virtual void Dispose(bool disposing)
    { }

    /// <summary>
    /// Прямой вызов <code>Dispose</code>
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      System.GC.SuppressFinalize(this);
    }

    #endregion

    #region ISupportInitialize Members

    public void BeginInit()
    {
      initialization = true;
    }



    public void EndInit()
    {
      initialization = false;
    }

    #endregion

    #region INotifyPropertyChanged Members

    public event PropertyChangedEventHandler PropertyChanged;

    #endregion
  }
}
