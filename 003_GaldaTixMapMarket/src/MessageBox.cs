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
}
