using System.Windows.Forms;

namespace GaldaTix.MapMarket.Track
{
  /// <summary>
  /// Скрыть рамку вокруг слайдера.
  /// </summary>
  public class TrackBarEx : TrackBar
  {
    /// <summary>
    /// Отключает рамку
    /// </summary>
    protected override bool ShowFocusCues
    {
      get
      {
        // Returning false keeps the focus rectangle from being drawn even while the slider has
        // keyboard focus.
        return false;
      }
    }

    /// <summary>
    /// Отключает написание горячих клавиш
    /// </summary>
    protected override bool ShowKeyboardCues
    {
      get
      {
        return false;
      }
    }
  }
}
