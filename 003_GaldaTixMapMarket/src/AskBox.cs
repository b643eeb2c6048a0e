namespace GaldaTix.MapMarket
{
	using System.Windows.Forms;

	/// <summary>
	/// Yes/No questions with the product name as caption and the question icon.
	/// </summary>
	public static class AskBox
	{
		public static DialogResult ShowYesNo(string question)
		{
			return ShowYesNo(true, "{0}", question);
		}

		public static DialogResult ShowYesNo(string questionFormat, params object[] args)
		{
			return ShowYesNo(true, questionFormat, args);
		}

		/// <param name="defaultYes">false makes "No" the default button (deletions).</param>
		public static DialogResult ShowYesNo(bool defaultYes, string questionFormat, params object[] args)
		{
			return MessageBox.Show(string.Format(questionFormat, args), Application.ProductName, MessageBoxButtons.YesNo,
				MessageBoxIcon.Question, defaultYes ? MessageBoxDefaultButton.Button1 : MessageBoxDefaultButton.Button2);
		}
	}
}
