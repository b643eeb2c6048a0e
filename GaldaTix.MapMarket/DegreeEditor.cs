namespace GaldaTix.MapMarket {
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using System.Drawing; 
    using C1.Win.C1FlexGrid;
    using C1.Win.C1SuperTooltip;
    using Win32;

    /// <summary>
    /// Редактор географической координаты в градусах и минутах
    /// </summary>
    public sealed class DegreeEditor : UserControl {
        /// <summary>
        /// Строка подсказки
        /// </summary>
        private const string ToolTipString = @"Значение должно быть <br> от 0 до {0}";

        /// <summary>
        /// The components
        /// </summary>
        private IContainer components;

        /// <summary>
        ///  Контрол для ввода целой градусной части координаты
        /// </summary>
        private TextBox txtDegrees;

        /// <summary>
        /// Контрол для ввода дробной минутной части коодинаты
        /// </summary>
        private TextBox txtMinutes;

        /// <summary>
        /// Контрол для выбора направления.
        /// </summary>
        private ComboBox cbxDirection;

        /// <summary>
        /// Контрол для подсказок об ошибках.
        /// </summary>
        private C1SuperTooltip toolTip;

        /// <summary>
        /// Грид редактора
        /// </summary>
        private readonly C1FlexGrid owner;

        /// <summary>
        /// Флаг отменданного редактирования
        /// </summary>
        private bool canceled;

        /// <summary>
        /// Current editor type 
        /// </summary>
        private DegreeEditorType currentEditorType;

        /// <summary>
        /// Временное значение отложенного ввода
        /// </summary>
        private char currentPendingKey;


        /// <summary>
        /// Освобождает используемые ресурсы. 
        /// </summary>
        /// <param name="disposing">весь пул управляемых ресурсов (managed resources) также должен быть освобожден; в противном случае <see langword="false"/>.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (this.components != null)) {
                this.components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Инициализирует компонент
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.txtDegrees = new System.Windows.Forms.TextBox();
            this.txtMinutes = new System.Windows.Forms.TextBox();
            this.cbxDirection = new System.Windows.Forms.ComboBox();
            this.toolTip = new C1.Win.C1SuperTooltip.C1SuperTooltip(this.components);

            this.SuspendLayout();

            // txtDegrees
            this.txtDegrees.Location = new System.Drawing.Point(3, 3);
            this.txtDegrees.Name = "txtDegrees";
            this.txtDegrees.Size = new System.Drawing.Size(54, 20);
            this.txtDegrees.TabIndex = 0;
            this.txtDegrees.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.DegreeEditor_KeyPress);
            this.txtDegrees.Validating += new System.ComponentModel.CancelEventHandler(this.txtDegrees_Validating);
            this.txtDegrees.KeyDown += new System.Windows.Forms.KeyEventHandler(this.DegreeEditor_KeyDown);

            // txtMinutes
            this.txtMinutes.Location = new System.Drawing.Point(63, 3);
            this.txtMinutes.Name = "txtMinutes";
            this.txtMinutes.Size = new System.Drawing.Size(54, 20);
            this.txtMinutes.TabIndex = 1;
            this.txtMinutes.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.DegreeEditor_KeyPress);
            this.txtMinutes.Validating += new System.ComponentModel.CancelEventHandler(this.txtMinutes_Validating);
            this.txtMinutes.KeyDown += new System.Windows.Forms.KeyEventHandler(this.DegreeEditor_KeyDown);

            //
            // cbxDirection
            //
            this.cbxDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxDirection.FormattingEnabled = true;
            this.cbxDirection.Location = new System.Drawing.Point(123, 3);
            this.cbxDirection.MaxDropDownItems = 2;
            this.cbxDirection.Name = "cbxDirection";
            this.cbxDirection.Size = new System.Drawing.Size(44, 21);
            this.cbxDirection.TabIndex = 3;
            this.cbxDirection.KeyDown += new System.Windows.Forms.KeyEventHandler(this.DegreeEditor_KeyDown);

            // toolTip
            this.toolTip.AutoPopDelay = 1000;
            this.toolTip.BackgroundGradient = C1.Win.C1SuperTooltip.BackgroundGradient.None;
            this.toolTip.Font = new System.Drawing.Font("Tahoma", 8F);

            //
            // DegreeEditor
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.cbxDirection);
            this.Controls.Add(this.txtMinutes);
            this.Controls.Add(this.txtDegrees);
            this.Name = "DegreeEditor";
            this.Size = new System.Drawing.Size(170, 27);
            this.Enter += new System.EventHandler(this.DegreeEditor_Enter);
            this.Validating += new System.ComponentModel.CancelEventHandler(this.DegreeEditor_Validating);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.DegreeEditor_KeyDown);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="DegreeEditor"/> 
        /// </summary>
        /// <param name="owner">Грид, который содержит этот элемент управления.</param>
        public DegreeEditor(C1FlexGrid owner) {
            // The owner grid is required because the editor places itself inside it and reads and
            // writes its cells.
            if (owner == null) {
                throw new ArgumentNullException("owner");
            }

            this.InitializeComponent();

            // The editor stays hidden until StartEdit places it over a cell.
            this.Visible = false;
            this.AutoSize = false;
            this.BackColor = SystemColors.Control;
            this.BorderStyle = BorderStyle.None;
            this.owner = owner;
            // The editor becomes a child control of the grid so its Location is in grid client
            // coordinates.
            this.owner.Controls.Add(this);
        }

        #region Properties properties

        /// <summary>
        /// Gets the row.
        /// </summary>
        /// <value>The row.</value>
        public int Row {
            get;
            private set;
        }

        /// <summary>
        /// Gets the col.
        /// </summary>
        /// <value>The col.</value>
        public int Col {
            get;
            private set;
        }

        #endregion

        #region Methods methods

        /// <summary>
        /// Начинает редактирование ячейки грида, которая содержит координату
        /// </summary>
        /// <param name="rowEdit">The row edit.</param>
        /// <param name="colEdit">The col edit.</param>
        /// <param name="editorType">Тип редактируемой координаты.</param>
        public void StartEdit(int rowEdit, int colEdit, DegreeEditorType editorType) {
            this.Row = rowEdit;
            this.Col = colEdit;
            this.currentEditorType = editorType;
            // Clears the Escape flag left over from the previous edit so OnLeave writes the new
            // value back.
            this.canceled = false;

            var editorLocation = this.owner.GetCellRect(this.Row, this.Col, true);
            this.Location = editorLocation.Location;

            // Defaults are 0 degrees and empty minutes; OnLeave reads empty minutes as zero.
            this.txtDegrees.Text = @"0";
            this.txtMinutes.Text = string.Empty;

            // Sign stays 0 for a pending key or an empty cell, which selects the first direction,
            // E or N.
            float sign = 0;

            // A digit typed on the grid to start editing replaces the degrees text, and the stored
            // cell value is ignored.
            if (char.IsNumber(this.currentPendingKey)) {
                this.txtDegrees.Text = this.currentPendingKey.ToString();
                // The caret follows the digit, so the next key typed does not replace it (a text box
                // entered without a selection of its own selects all its text).
                this.txtDegrees.SelectionStart = 1;
            } else if (this.owner[this.Row, this.Col] != null) {
                // The cell value is unboxed as float, so the cell must hold a float; OnLeave
                // writes a double back.
                var coord = (float)this.owner[this.Row, this.Col];

                sign = Math.Sign(coord);

                // Degrees come from the absolute value, for example -37.5 gives 37 degrees and 30
                // minutes with the second direction chosen.
                var degrees = (int)Math.Floor(sign < 0 ? -coord : coord);
                var minutes = (sign * coord - degrees) * 60;

                this.txtDegrees.Text = degrees.ToString();
                this.txtMinutes.Text = minutes.ToString(@"0.0000000");
            }

            this.cbxDirection.Items.Clear();
            if (this.currentEditorType == DegreeEditorType.Longitude) {
                this.cbxDirection.Items.Add(@"E");
                this.cbxDirection.Items.Add(@"W");
            } else {
                this.cbxDirection.Items.Add(@"N");
                this.cbxDirection.Items.Add(@"S");
            }
            // Index 1 is W or S and stands for a negative coordinate; OnLeave relies on the same
            // index order.
            this.cbxDirection.SelectedIndex = sign < 0 ? 1 : 0;

            this.Visible = true;
            // Selecting the control fires Enter, which moves focus to the degrees box.
            this.Select();
        }

        /// <summary>
        /// Sets the pending key.
        /// </summary>
        /// <param name="pendingKey">The pending key.</param>
        public void SetPendingKey(char pendingKey) {
            this.currentPendingKey = pendingKey;
        }

        /// <summary>
        /// Обновляет позицию редактора
        /// </summary>
        public void UpdatePosition() {
            //update location
            var dst = this.owner.GetCellRect(this.Row, this.Col, false);

            //clip the result to be inside the viewable display area...
            Rectangle src = this.owner.ClientRectangle;
            // The visible area starts past the fixed rows and columns, so the editor never covers
            // the headers.
            src.X = this.owner.Cols[this.owner.Cols.Fixed].Left;
            src.Y = this.owner.Rows[this.owner.Rows.Fixed].Top;
            src.Width -= src.X;
            src.Height -= src.Y;
            // If the cell is scrolled fully out of view, Intersect returns an empty rectangle and
            // its Location is the origin.
            dst = Rectangle.Intersect(dst, src);

            //...and update the editor's location
            this.Location = dst.Location;
        }

        #endregion

        #region Event handling

        /// <summary>
        /// Handle Key Events.
        /// </summary>
        /// <param name="sender">A control where event occured.</param>
        /// <param name="e">Event arguments.</param>
        private void DegreeEditor_KeyDown(object sender, KeyEventArgs e) {
            switch (e.KeyCode) {
                case Keys.Escape:
                    // Escape sets the cancel flag before focus leaves, so OnLeave skips writing
                    // the value.
                    this.canceled = true;
                    this.owner.Select();
                    e.Handled = true;
                    break;

                case Keys.Tab:
                    // Tab is handled here; it is let through only for a sender that isn't handled
                    // by the branches below.
                    e.Handled = true;
                    if (e.Shift) {
                        if (sender.Equals(this.txtDegrees)) {
                            // Shift+Tab from degrees leaves the editor only when the degrees are
                            // valid; MoveCursor with Tab then moves one column right even though
                            // Shift is held.
                            if (this.ValidateDegrees(this.txtDegrees.Text)) {
                                this.owner.Select();
                                this.MoveCursor(e.KeyCode);
                            }
                        } else if (sender.Equals(this.txtMinutes)) {
                            if (ValidateMinutes(this.txtMinutes.Text)) {
                                this.txtDegrees.Select();
                            }
                        } else if (sender.Equals(this.cbxDirection) && !this.IsComboBoxOpen()) {
                            this.txtMinutes.Select();
                        } else {
                            // This also covers the open combo box, so the list gets the key
                            // itself.
                            e.Handled = false;
                        }
                    } else {
                        if (sender.Equals(this.txtDegrees)) {
                            if (this.ValidateDegrees(this.txtDegrees.Text)) {
                                this.txtMinutes.Select();
                            }
                        } else if (sender.Equals(this.txtMinutes)) {
                            if (ValidateMinutes(this.txtMinutes.Text)) {
                                this.cbxDirection.Select();
                            }
                        } else if (sender.Equals(this.cbxDirection) && !this.IsComboBoxOpen()) {
                            this.owner.Select();
                            this.MoveCursor(e.KeyCode);
                        } else {
                            e.Handled = false;
                        }
                    }
                    break;

                case Keys.Prior:
                case Keys.Next:
                case Keys.Up:
                case Keys.Down:
                case Keys.Return:
                    // While the direction list is open, these keys go to the list instead of
                    // ending the edit.
                    if (sender.Equals(this.cbxDirection) && this.IsComboBoxOpen()) {
                        return;
                    }

                    if (sender.Equals(this.txtDegrees)) {
                        if (!this.ValidateDegrees(this.txtDegrees.Text)) {
                            this.ShowDegreeToolTip();
                            return;
                        }
                    } else if (sender.Equals(this.txtMinutes) && !ValidateMinutes(this.txtMinutes.Text)) {
                        this.ShowMinutesToolTip();
                        return;
                    }

                    // Focus goes back to the grid first so OnLeave commits the value before the
                    // grid cursor moves.
                    this.owner.Select();
                    e.Handled = true;
                    this.MoveCursor(e.KeyCode);
                    break;

                case Keys.Right:
                    break;
            }
        }

        /// <summary>
        /// Отбрасывает недопустимые вводимые символы
        /// </summary>
        /// <param name="sender">The <see cref="System.Object"/> instance containing the event data.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.KeyPressEventArgs"/> instance containing the event data.</param>
        private void DegreeEditor_KeyPress(object sender, KeyPressEventArgs e) {
            this.toolTip.Hide();

            if (sender.Equals(this.txtDegrees)) {
                // Control characters such as backspace have codes at or below space and are let
                // through; other non-digits are dropped.
                if (!char.IsDigit(e.KeyChar) && (e.KeyChar > ' ')) {
                    e.Handled = true;
                    return;
                }
            } else if (sender.Equals(this.txtMinutes) && !char.IsDigit(e.KeyChar) && !char.IsPunctuation(e.KeyChar) && (e.KeyChar > ' ')) {
                e.Handled = true;
            }
        }
             

        /// <summary>
        /// Перемещает курсор ввода в гриде в направлении, заданном клавишей.
        /// </summary>
        /// <param name="key">The key.</param>
        private void MoveCursor(Keys key) {
            this.owner.Select();

            var rowLeft = this.owner.Row;
            var colMove = this.owner.Col;

            switch (key) {
                case Keys.Up:
                    rowLeft--;
                    break;

                case Keys.Down:
                    rowLeft++;
                    break;

                case Keys.Prior:
                    // Page Up and Page Down move by 10 rows; the result is then clamped to the
                    // non-fixed grid range.
                    rowLeft -= 10;
                    break;

                case Keys.Next:
                    rowLeft += 10;
                    break;

                case Keys.Return:
                    rowLeft++;
                    break;

                case Keys.Tab:
                    colMove++;
                    break;
            }

            if (rowLeft < this.owner.Rows.Fixed) {
                rowLeft = this.owner.Rows.Fixed;
            }

            if (colMove < this.owner.Cols.Fixed) {
                colMove = this.owner.Cols.Fixed;
            }

            if (rowLeft > (this.owner.Rows.Count - 1)) {
                rowLeft = this.owner.Rows.Count - 1;
            }

            if (colMove > (this.owner.Cols.Count - 1)) {
                colMove = this.owner.Cols.Count - 1;
            }

            this.owner.Select(rowLeft, colMove, true);
        }

        /// <summary>
        /// Записывает значение в грид при уходе с редактора.
        /// </summary>
        /// <param name="e">Event arguments.</param>
        protected override void OnLeave(EventArgs e) {
            // After Escape nothing is written back, and only the pending key is reset.
            if (!this.canceled) {
                // Ошибка валидации градусной части координат 
                if (!this.ValidateDegrees(this.txtDegrees.Text)) {
                    this.txtDegrees.Focus();
                    this.ShowDegreeToolTip();
                    // After a degrees error, the method returns while the editor stays visible,
                    // and focus is sent back to the degrees box.
                    return;
                }

                // Ошибка валидации минутной части координаты 
                if ((this.txtMinutes.Text.Trim().Length != 0) && !ValidateMinutes(this.txtMinutes.Text)) {
                    this.txtMinutes.Focus();
                    this.ShowMinutesToolTip();
                    return;
                }

                // Blank or whitespace-only minutes count as zero.
                var isMinutesEmpty = this.txtMinutes.Text.Trim().Length == 0;

                // Example: 55 degrees and 30 minutes give 55.5; with W or S chosen the value
                // becomes -55.5.
                var value = int.Parse(this.txtDegrees.Text) + (isMinutesEmpty ? 0 : (double.Parse(this.txtMinutes.Text) / 60));

                if (this.cbxDirection.SelectedIndex == 1) {
                    value = -value;
                }

                this.owner[this.Row, this.Col] = value;
                // Reselects the edited cell because the grid cursor may have moved after
                // MoveCursor.
                this.owner.Select(this.Row, this.Col);
            }

            // The pending key is cleared so the next edit starts from the cell value and not from
            // a stale keystroke.
            this.currentPendingKey = (char)0;
            this.Visible = false;
            // Leave is raised after the value is written, so its handler reads the new value;
            // after Escape nothing was written and it is not raised.
            if (!this.canceled) {
                base.OnLeave(e);
            }
        }

        /// <summary>
        /// Under Mono the direction list moves its choice on Up, Down, Page Up and Page Down before
        /// its KeyDown is raised, so these keys, which end the edit, wrote the other direction; the
        /// editor takes them first.
        /// </summary>
        protected override bool ProcessKeyPreview(ref Message m) {
            var e = new KeyEventArgs((Keys)m.WParam.ToInt32() | ModifierKeys);
            if (m.Msg == 0x100 && this.cbxDirection.Focused && (e.KeyCode == Keys.Up || e.KeyCode == Keys.Down || e.KeyCode == Keys.Prior || e.KeyCode == Keys.Next)) {
                this.DegreeEditor_KeyDown(this.cbxDirection, e);
                return e.Handled;
            }
            return base.ProcessKeyPreview(ref m);
        }

        /// <summary>
        /// Проверяет, раскрыт ли комбо бокс.
        /// </summary>
        /// <returns><c>True</c> - если открыт; иначе <c>false</c>.</returns>
        private bool IsComboBoxOpen() {
            // Asked of the control: under Mono the combo box answers no native message.
            return this.cbxDirection.DroppedDown;
        }

        /// <summary>
        /// Проверяет, находится ли введенное значение в заданном диапазоне.
        /// </summary>
        /// <param name="text">Проверяемый текст.</param>
        /// <returns><c>false</c> - если введенное значение не корректно; иначе <c>true</c>.</returns>
        private bool ValidateDegrees(string text) {
            int value;
            // Degrees must be a whole number from 0 to 180 for longitude and from 0 to 90 for
            // latitude; the direction gives the sign.
            return int.TryParse(text, out value) && (value >= 0) && (value <= (this.currentEditorType == DegreeEditorType.Longitude ? 180 : 90));
        }

        /// <summary>
        /// Проверяет, находится ли введенное значение в заданном диапазоне
        /// </summary>
        /// <param name="text">Проверяемый корректность текст + проверяет диапазон.</param>
        /// <returns><c>false</c> - если введенное значение не корректно; иначе <c>true</c></returns>
        private static bool ValidateMinutes(string text) {
            float value;
            // Minutes must lie in [0, 60); blank minutes count as zero, as OnLeave reads them. The
            // parse uses the current culture, so the decimal separator follows regional settings.
            return text.Trim().Length == 0 || float.TryParse(text, out value) && (0 <= value) && (value < 60);
        }

        /// <summary>
        /// Вызывает событие Validating
        /// </summary>
        /// <param name="sender">The <see cref="System.Object"/> instance containing the event data.</param>
        /// <param name="e">The <see cref="System.ComponentModel.CancelEventArgs"/> instance containing the event data.</param>
        private void txtDegrees_Validating(object sender, CancelEventArgs e) {
            if (!this.Visible)
                return;
            // Cancelling keeps focus in the box until the value is valid.
            e.Cancel = !this.ValidateDegrees(this.txtDegrees.Text);
            if (e.Cancel) {
                this.ShowDegreeToolTip();
            } else {
                this.toolTip.Hide();
            }
        }

        /// <summary>
        /// Вызывает событие Validating
        /// </summary>
        /// <param name="sender">The <see cref="System.Object"/> instance containing the event data.</param>
        /// <param name="e">The <see cref="System.ComponentModel.CancelEventArgs"/> instance containing the event data.</param>
        private void txtMinutes_Validating(object sender, CancelEventArgs e) {
            if (!this.Visible)
                return;
            e.Cancel = !ValidateMinutes(this.txtMinutes.Text);
            if (e.Cancel) {
                this.ShowMinutesToolTip();
            } else {
                this.toolTip.Hide();
            }
        }

        /// <summary>
        /// Вызодит при активации поля
        /// </summary>
        /// <param name="sender">The <see cref="System.Object"/> instance containing the event data.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void DegreeEditor_Enter(object sender, EventArgs e) {
            // Entering the editor always puts the caret in the degrees box.
            this.txtDegrees.Focus();
        }

        /// <summary>
        /// Вызывает событие Validating.
        /// </summary>
        /// <param name="sender">The <see cref="System.Object"/> instance containing the event data.</param>
        /// <param name="e">The <see cref="System.ComponentModel.CancelEventArgs"/> instance containing the event data.</param>
        private void DegreeEditor_Validating(object sender, CancelEventArgs e) {
            if (!this.Visible)
                return;
            // Degrees are checked first, so only one tooltip is shown at a time.
            if (!this.ValidateDegrees(this.txtDegrees.Text)) {
                e.Cancel = true;
                this.ShowDegreeToolTip();
                return;
            }

            this.toolTip.Hide();

            if (!ValidateMinutes(this.txtMinutes.Text)) {
                e.Cancel = true;
                this.ShowMinutesToolTip();
                return;
            }

            this.toolTip.Hide();
        }

        /// <summary>
        /// Показывает подсказку для градусов.
        /// </summary>
        private void ShowDegreeToolTip() {
            // No tooltip is shown while the editor is hidden, for example after OnLeave has
            // finished.
            if (!this.Visible) {
                return;
            }

            var toolTipStr = string.Format(ToolTipString, this.currentEditorType == DegreeEditorType.Longitude ? 180 : 90);
            this.toolTip.Show(toolTipStr, this.txtDegrees);
        }

        /// <summary>
        /// Показывает подсказку для минут.
        /// </summary>
        private void ShowMinutesToolTip() {
            if (!this.Visible) {
                return;
            }

            // Shows 59 as the upper bound even though fractional values below 60 are accepted.
            var toolTipStr = string.Format(ToolTipString, 59);
            this.toolTip.Show(toolTipStr, this.txtMinutes);
        }

        #endregion
    }
}
