/*
 * Small tool window for transport details that keeps its own caption and its owner's caption drawn
 * as active, and saves its size, location and window state in application settings. Load restores
 * these, and when the saved location is (-1, -1) it places the window at the top-right corner of
 * the map view rectangle. Closing writes them back, using the restore bounds when the window is
 * not in the normal state.
 */
namespace GaldaTix.MapMarket
{
  using System;
  using System.Drawing;
  using System.Windows.Forms;
  using GaldaTix.Win32;
  using GaldaTix.MapMarket.Properties;

  public partial class TransportInfoForm : Form
  {
    public TransportInfoForm( Rectangle mapViewRectangle )
    {
      InitializeComponent();
      this.mapViewRectangle = mapViewRectangle;
    }

    protected override void WndProc( ref Message m )
    {
      if ( m.Msg == WM_NCACTIVATE )
      {
        // A WParam of 1 tells Windows to draw the caption as active; the same message is sent to
        // the owner so its caption also stays active while this window has focus.
        m.WParam = new IntPtr( 1 );
        if ( Owner != null )
          User32.SendMessage( Owner.Handle, WM_NCACTIVATE, new IntPtr( 1 ), IntPtr.Zero );
      }
      base.WndProc( ref m );
    }

    private void TransportInfoForm_Load( object sender, EventArgs e )
    {
      Size = Settings.Default.TransportInfoFormSize;
      WindowState = Settings.Default.TransportInfoFormWindowState;

      Point point = Settings.Default.TransportInfoFormLocation;
      // (-1, -1) marks a location that was never saved; for example with a map right edge of 800,
      // a top of 100 and a width of 422 the window goes to (378, 100).
      if ( point.X == -1 && point.Y == -1 )
      {
        point.X = mapViewRectangle.Right - Size.Width;
        point.Y = mapViewRectangle.Top;
      }

      Location = point;
    }

    private void TransportInfoForm_FormClosing( object sender, FormClosingEventArgs e )
    {
      Settings.Default.TransportInfoFormWindowState = WindowState;
      // When minimized or maximized, the restore bounds are saved, so the next Load reopens the
      // window at its normal size and position.
      switch ( WindowState )
      {
        case FormWindowState.Normal:
          Settings.Default.TransportInfoFormSize = Size;
          Settings.Default.TransportInfoFormLocation = Location;
          break;
        default:
          Settings.Default.TransportInfoFormSize = RestoreBounds.Size;
          Settings.Default.TransportInfoFormLocation = RestoreBounds.Location;
          break;
      }
    }

    protected override void Dispose( bool disposing )
    {
      if ( disposing && ( components != null ) )
      {
        components.Dispose();
      }
      base.Dispose( disposing );
    }

    private const int WM_NCACTIVATE = 0x86;
    private readonly Rectangle mapViewRectangle;
  }
}
