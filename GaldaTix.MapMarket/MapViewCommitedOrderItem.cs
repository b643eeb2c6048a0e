/*
 * A committed-order marker drawn as a filled triangle in a fixed colour and tagged with a client
 * id and a date. Measure sets both the draw and select sizes to 20 by 20, and OffsetBounds moves
 * the drawing by half of that in each direction. The hash code is based on object identity.
 */
namespace GaldaTix.MapMarket
{
  using System;
  using System.Drawing;
  using GaldaTix.Controls.MapView;

  public sealed class MapViewCommitedOrderItem : MapViewItem
  {
    public MapViewCommitedOrderItem(
      Color color,
      GeoPoint longLat,
      int filter,
      int clientId,
      DateTime date )
      : base( longLat, filter )
    {
      this.color = color;
      // Created once from the colour and reused for every draw.
      brush = new SolidBrush( this.color );
      this.clientId = clientId;
      this.date = date;
    }

    public int ClientId
    {
      get
      {
        return clientId;
      }
    }

    public DateTime Date
    {
      get
      {
        return date;
      }
    }

    public override Point OffsetBounds
    {
      get
      {
        return new Point( -10, -10 );
      }
    }

    protected override void Draw(
      Graphics g,
      Point point )
    {
      // Apex at top centre and base along the bottom of the 20 by 20 box; for point (100, 50) the
      // corners are (110, 50), (120, 70) and (100, 70).
      Point[] pts = new Point[] { 
        new Point( point.X + 10, point.Y ), 
        new Point( point.X + 20, point.Y + 20 ), 
        new Point( point.X, point.Y + 20 ) 
      };
      g.FillPolygon( brush, pts );
    }

    protected override void Measure(
      Graphics g )
    {
      selectedSize = new Size( 20, 20 );
      drawSize = selectedSize;
    }

    public override Size DrawSize
    {
      get
      {
        return drawSize;
      }
    }
    public override Size SelectSize
    {
      get
      {
        return selectedSize;
      }
    }

    protected override int GetHashCodeImpl()
    {
      // Identity hash, so two markers with the same colour, client and date still hash
      // differently.
      return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode( this );
    }

    private Size selectedSize, drawSize;

    private readonly Color color;
    private readonly int clientId;
    private readonly DateTime date;
    private readonly SolidBrush brush;

  }
}
