namespace GaldaTix.MapMarket {
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    using C1.Win.C1FlexGrid;

    using GaldaTix.Internal;

    /// <summary>
    /// Time-only picker laid over a grid cell. The time stays within the agent's working hours on
    /// the cell's date.
    /// </summary>
    public sealed class VisitTimeEditor : DateTimePicker {
        #region Events

        public event EventHandler<CancelEventArgs> EndEdit;

        #endregion

        private readonly C1FlexGrid owner;

        private IContainer components;

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();

        }

        protected override void Dispose(bool disposing) {
            if (disposing && this.components != null)
                this.components.Dispose();
            base.Dispose(disposing);
        }

        public VisitTimeEditor(C1FlexGrid owner) {
            if (owner == null) {
                throw new ArgumentNullException("owner");
            }
            this.owner = owner;

            this.InitializeComponent();

            this.Format = DateTimePickerFormat.Custom;
            this.CustomFormat = "HH:mm";
            this.ShowUpDown = true;
            this.Visible = false;

            this.owner.Controls.Add(this);
        }

        public int Row { get; private set; }
        public int Col { get; private set; }
        public string WeekDayName { get; private set; }

        public void StartEdit(int row, int col, string weekDayName) {
            this.Row = row;
            this.Col = col;
            this.WeekDayName = weekDayName;
            // Counts as cancelled unless Return is pressed.
            this.canceled = true;
            var cellRect = this.owner.GetCellRect(this.Row, this.Col, true);
            this.Location = cellRect.Location;
            this.Size = cellRect.Size;
            var dayWorkTime = MapMarketSettings.Instance.AgentWorkTime;
            var dateTime = (DateTime)this.owner[row, col];
            // The previous cell's limits are dropped first, since its date can differ. Value is
            // set before MinDate and MaxDate. A cell time outside the working hours is pulled into
            // range when the limits are applied.
            this.MinDate = DateTimePicker.MinimumDateTime;
            this.MaxDate = DateTimePicker.MaximumDateTime;
            this.Value = dateTime;
            this.MinDate = dateTime.Date + dayWorkTime.First.ToTimeSpan();
            this.MaxDate = dateTime.Date + dayWorkTime.Last.ToTimeSpan();
            this.Visible = true;
            this.Select();
            // Under Mono a picker entered selects none of its fields, so keys and the up-down
            // buttons changed nothing; Right selects the hours, as the focus does under Windows.
            if (Type.GetType("Mono.Runtime") != null)
                this.OnKeyDown(new KeyEventArgs(Keys.Right));
        }

        public void UpdatePosition() {
            var location = this.owner.GetCellRect(this.Row, this.Col, false);
            var ownerRect = this.owner.ClientRectangle;
            // Clips to the area past the fixed rows and columns, so a scrolled editor does not
            // cover the headers.
            ownerRect.X = this.owner.Cols[this.owner.Cols.Fixed].Left;
            ownerRect.Y = this.owner.Rows[this.owner.Rows.Fixed].Top;
            ownerRect.Width -= ownerRect.X;
            ownerRect.Height -= ownerRect.Y;
            location = Rectangle.Intersect(location, ownerRect);
            this.Location = location.Location;
        }

        protected override void OnKeyDown(KeyEventArgs e) {
            if (e.KeyCode == Keys.Escape) {
                e.Handled = true;
                this.OnEndEdit();
                this.owner.Select();
            }
            else if (e.KeyCode == Keys.Return) {
                this.canceled = false;
                e.Handled = true;
                this.OnEndEdit();
                this.owner.Select();
            }
            else {
                base.OnKeyDown(e);
            }
        }

        protected override void WndProc(ref Message m) {
            // Under Mono a field stepped or typed past the working hours (MinDate, MaxDate) threw;
            // the Windows control keeps the time.
            try {
                base.WndProc(ref m);
            }
            catch (ArgumentOutOfRangeException) {
            }
        }

        protected override void OnLeave(EventArgs e) {
            base.OnLeave(e);
            // Leaving hides the editor without raising EndEdit.
            this.Visible = false;
        }

        private void OnEndEdit() {
            var eventhandler = this.EndEdit;
            if (eventhandler != null) {
                eventhandler(this, new CancelEventArgs(this.canceled));
            }
        }


        private bool canceled;
    }
}
