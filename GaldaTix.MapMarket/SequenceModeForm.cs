/*
 * Shows the instructions and the next point number for a map mode in which the user numbers points
 * in order, choosing one of two texts by mode type. The owning code moves the number through the
 * Inc, Dec and Reset methods and hears the two buttons through the Completed and Clean events.
 * Activation messages are altered so that both this form and its owner keep an active-looking
 * title bar.
 */
using System;
using System.Windows.Forms;
using GaldaTix.Win32;

namespace GaldaTix.MapMarket
{
    public partial class SequenceModeForm : Form
    {
        /// <summary>
        /// Windows message sent when a window's non-client area must be drawn as active or
        /// inactive.
        /// </summary>
        private const int WM_NCACTIVATE = 0x0086;

        public event EventHandler Completed;
        public event EventHandler Clean;
        private int sequenceNumber;

        public SequenceModeForm(SequenceModeFormType sequenceModeFormType)
            : this(1, sequenceModeFormType)
        {
        }

        public SequenceModeForm(int startupSequenceNumber, SequenceModeFormType sequenceModeFormType)
        {
            // Zero is replaced by 1; negative starting numbers are kept as given.
            if (startupSequenceNumber == 0)
                startupSequenceNumber = 1;

            InitializeComponent();

            switch (sequenceModeFormType)
            {
                case SequenceModeFormType.Развоз:
                    messageLabel.Text = "Последовательными кликами левой кнопкой мыши задайте очередность точек " +
                        "на маршруте. Клик на последней точке отменяет её нумерацию. Для изменения очередности точки на маршруте" +
                        " перетащите ее левой кнопкой мыши на точку с желаемым номером и выберите порядок включения - до или после " +
                        "указанной точки, или на линию соединяющую точки. Для завершения простановки кликните по иконке склада или " +
                        "нажмите кнопку \"Завершить\".";

                    Text = "Режим создания очередности развоза";
                    break;

                case SequenceModeFormType.Посещения:
                    messageLabel.Text = "Последовательными кликами левой кнопкой мыши " +
                        "задайте очередность точек посещения. Клик на последней точке отменяет её нумерацию. " +
                        "Для изменения очередности посещения точки перетащите ее левой кнопкой мыши на точку с " +
                        "желаемым номером и выберите порядок включения - до или после указанной точки, или на линию " +
                        "соединяющую точки. Для завершения простановки нажмите кнопку \"Завершить\".";

                    Text = "Режим создания очередности посещения";
                    break;

                default:
                    // Any other mode value throws before the number is set.
                    throw new ArgumentOutOfRangeException("sequenceModeFormType");
            }

            sequenceNumber = startupSequenceNumber;

            numberLabel.Text = sequenceNumber.ToString();
        }

        /// <summary>
        /// Every write to the number also rewrites the label, so the shown value matches the field.
        /// </summary>
        public int SequenceNumber
        {
            get { return sequenceNumber; }
            set
            {
                sequenceNumber = value;
                numberLabel.Text = sequenceNumber.ToString();
            }
        }

        public void IncSequenceNumber()
        {
            sequenceNumber++;
            numberLabel.Text = sequenceNumber.ToString();
        }

        public void ResetSequenceNumber()
        {
            sequenceNumber = 1;
            numberLabel.Text = sequenceNumber.ToString();
        }

        /// <summary>
        /// There is no lower bound, so starting from 1 this gives 0.
        /// </summary>
        public void DecSequenceNumber()
        {
            sequenceNumber--;
            numberLabel.Text = sequenceNumber.ToString();
        }

        private void endButton_Click(object sender, EventArgs e)
        {
            // With no subscribers, the click does nothing.
            if (Completed != null)
                Completed(this, EventArgs.Empty);
        }

        protected override void WndProc(ref Message m)
        {
            if (m.Msg == WM_NCACTIVATE)
            {
                // A WParam of 1 makes default handling draw the title bar as active, so the form
                // still looks active while focus is elsewhere. The owner is sent the same message
                // so both appear active together.
                m.WParam = new IntPtr(1);
                if (Owner != null)
                    User32.SendMessage(Owner.Handle, WM_NCACTIVATE, new IntPtr(1), IntPtr.Zero);
            }

            base.WndProc(ref m);
        }

        private void cleanButton_Click(object sender, EventArgs e)
        {
            if (Clean != null)
                Clean(this, EventArgs.Empty);
        }
    }
}
