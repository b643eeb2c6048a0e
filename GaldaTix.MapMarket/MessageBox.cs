namespace GaldaTix.MapMarket {
    using System;
    using System.Text;
    using System.Windows.Forms;

    public static class InfoBox {
        public static void Show(string message) {
            MessageBox.Show(message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }

        public static void Show(string format, params object[] args) {
            MessageBox.Show(string.Format(format, args), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }
    }

    public static class ErrorBox {
        public static void Show(string message) {
            MessageBox.Show(message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        public static void Show(Exception exception, string message) {
            var sb = new StringBuilder();
            // The caption line comes first, then the exception message on the next line.
            sb.AppendLine(message).Append(exception.Message);
            MessageBox.Show(sb.ToString(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        public static void Show(string format, params object[] args) {
            MessageBox.Show(string.Format(format, args), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        public static void Show(Exception exception, string format, params object[] args) {
            var sb = new StringBuilder();
            // The format and args are expanded before the exception message is added.
            sb.AppendFormat(format, args).AppendLine().Append(exception.Message);
            MessageBox.Show(sb.ToString(), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }

    /// <summary>
    /// Yes/No questions with the product name as caption and the question icon.
    /// </summary>
    public static class AskBox {
        public static DialogResult ShowYesNo(string question) {
            return ShowYesNo(true, "{0}", question);
        }

        public static DialogResult ShowYesNo(string questionFormat, params object[] args) {
            return ShowYesNo(true, questionFormat, args);
        }

        /// <param name="defaultYes">false makes "No" the default button (deletions).</param>
        public static DialogResult ShowYesNo(bool defaultYes, string questionFormat, params object[] args) {
            DialogResult result = MessageBox.Show(string.Format(questionFormat, args), Application.ProductName, MessageBoxButtons.YesNo,
                MessageBoxIcon.Question, defaultYes ? MessageBoxDefaultButton.Button1 : MessageBoxDefaultButton.Button2);
            // Under Mono Escape closes the box with Cancel (Windows lets a Yes/No box answer only
            // Yes or No), which callers testing for No took as Yes: it answers No.
            return result == DialogResult.Cancel ? DialogResult.No : result;
        }
    }
}
