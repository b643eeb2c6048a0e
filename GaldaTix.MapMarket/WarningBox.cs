/*
 * Shows warning message boxes with an exclamation icon and the application's product name as the
 * caption, with either an OK button or Yes and No buttons. The format overloads pass the text
 * through string.Format first, so the placeholders must match the arguments or string.Format
 * throws.
 */
namespace GaldaTix.MapMarket
{
  using System.Windows.Forms;

  public static class WarningBox
  {
    public static void Show( string message )
    {
      MessageBox.Show( message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation );
    }

    public static void Show(
      string format,
      params object[] args )
    {
      MessageBox.Show( string.Format( format, args ), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation );
    }

    /// <summary>
    /// Returns Yes or No, depending on the button the user picks.
    /// </summary>
    public static DialogResult ShowYesNo( string question )
    {
      return MessageBox.Show( question, Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation );
    }

    public static DialogResult ShowYesNo(
      string questionFormat,
      params object[] args )
    {
      return MessageBox.Show( string.Format( questionFormat, args ), Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation );
    }
  }
}
