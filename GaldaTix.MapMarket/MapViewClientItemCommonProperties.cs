/*
 * Holds the font, brushes and 2-pixel pens that client map items share, built from the five
 * colours given to the constructor. Each Set method disposes the resource it replaces, builds a
 * new one and then raises Changed with the kind of property that changed, so subscribers can fetch
 * the new object through the getters. Dispose and the finalizer release the brushes and pens. The
 * font is held by reference and is disposed only when SetFont replaces it.
 */
namespace GaldaTix.MapMarket
{
  using System;
  using System.Drawing;
  using System.Runtime.CompilerServices;

  public sealed class MapViewClientItemCommonProperties : IDisposable
  {
    public MapViewClientItemCommonProperties(
      Font font,
      Color foreColor,
      Color backgroundColor,
      Color selectedColor,
      Color withoutTransportColor)
    {
      this.font = font;
      foreBrush = new SolidBrush(foreColor);
      // Pens here are 2 pixels wide.
      forePen = new Pen(foreColor, 2);
      backgroundBrush = new SolidBrush(backgroundColor);
      selectedBrush = new SolidBrush(selectedColor);
      selectedPen = new Pen(selectedColor, 2);
      withoutTransportBrush = new SolidBrush(withoutTransportColor);
    }

    public Font Font
    {
      get
      {
        return font;
      }
    }

    public SolidBrush ForeBrush
    {
      get
      {
        return foreBrush;
      }
    }

    public Pen ForePen
    {
      get
      {
        return forePen;
      }
    }

    public SolidBrush BackgroundBrush
    {
      get
      {
        return backgroundBrush;
      }
    }

    public SolidBrush SelectedBrush
    {
      get
      {
        return selectedBrush;
      }
    }

    public Pen SelectedPen
    {
      get
      {
        return selectedPen;
      }
    }

    public SolidBrush WithoutTransportBrush
    {
      get
      {
        return withoutTransportBrush;
      }
    }

    /// <summary>
    /// Null checks let Dispose run more than once, including again from the finalizer; afterwards
    /// the brush and pen getters return null and the Set methods must not be called, since they
    /// dispose the current field without checking it.
    /// </summary>
    public void Dispose()
    {
      if (foreBrush != null)
      {
        foreBrush.Dispose();
        foreBrush = null;
      }

      if (forePen != null)
      {
        forePen.Dispose();
        forePen = null;
      }

      if (backgroundBrush != null)
      {
        backgroundBrush.Dispose();
        backgroundBrush = null;
      }

      if (selectedBrush != null)
      {
        selectedBrush.Dispose();
        selectedBrush = null;
      }

      if (selectedPen != null)
      {
        selectedPen.Dispose();
        selectedPen = null;
      }

      if (withoutTransportBrush != null)
      {
        withoutTransportBrush.Dispose();
        withoutTransportBrush = null;
      }
    }

    public event EventHandler<MapViewClientItemCommonPropertiesChangedEventArgs> Changed
    {
      // Synchronized accessors lock on the instance, so subscriptions and removals on different
      // threads do not lose handlers.
      [MethodImpl( MethodImplOptions.Synchronized )]
      add
      {
        changed += value;
      }
      [MethodImpl( MethodImplOptions.Synchronized )]
      remove
      {
        changed -= value;
      }
    }

    public void SetFont( Font newFont )
    {
      // The previous font is disposed here, so no one may keep drawing with it, and this object
      // now owns newFont.
      font.Dispose();
      font = newFont;
      RaiseChangedEvent( MapViewClientItemCommonPropertiesChangedEventType.Font );
    }

    public void SetForeColor(
      Color color )
    {
      // Objects fetched earlier from ForeBrush or ForePen are disposed here, so users must read
      // the getters again after Changed.
      foreBrush.Dispose();
      forePen.Dispose();

      foreBrush = new SolidBrush( color );
      forePen = new Pen( color, 2 );

      RaiseChangedEvent( MapViewClientItemCommonPropertiesChangedEventType.ForeColor );
    }

    public void SetBackgroundColor(
      Color color )
    {
      backgroundBrush.Dispose();

      backgroundBrush = new SolidBrush( color );

      RaiseChangedEvent( MapViewClientItemCommonPropertiesChangedEventType.BackgroundColor );
    }

    public void SetSelectedColor(
      Color color )
    {
      selectedBrush.Dispose();
      selectedBrush = new SolidBrush( color );

      selectedPen.Dispose();
      selectedPen = new Pen( color );

      RaiseChangedEvent( MapViewClientItemCommonPropertiesChangedEventType.SelectedColor );
    }

    public void SetWithoutTransportColor(
      Color color )
    {
      withoutTransportBrush.Dispose();
      withoutTransportBrush = new SolidBrush( color );
      RaiseChangedEvent( MapViewClientItemCommonPropertiesChangedEventType.WithoutTransportColor );
    }

    private void RaiseChangedEvent(
      MapViewClientItemCommonPropertiesChangedEventType eventType )
    {
      // Handlers run synchronously on the calling thread before the Set method returns; with no
      // subscribers nothing is raised.
      if ( changed != null )
        changed( this, new MapViewClientItemCommonPropertiesChangedEventArgs( eventType ) );
    }

    /// <summary>
    /// Releases the brushes and pens if Dispose was never called.
    /// </summary>
    ~MapViewClientItemCommonProperties()
    {
      Dispose();
    }

    private SolidBrush backgroundBrush;
    private Font font;
    private SolidBrush foreBrush;
    private Pen forePen;
    private SolidBrush selectedBrush;
    private Pen selectedPen;
    private SolidBrush withoutTransportBrush;
    private EventHandler<MapViewClientItemCommonPropertiesChangedEventArgs> changed;
  }
}
