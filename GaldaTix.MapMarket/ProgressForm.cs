/*
 * Shows a top-most, fixed-size dialog with a message label over a progress bar and a cancel
 * button. The range, value, message and caption properties pass straight through to those
 * controls, while CanCanceled and UserState are kept on the form itself. Both the cancel button
 * and the title-bar close button raise ProgressCanceled carrying UserState, but only when
 * CanCanceled is true and a handler is attached.
 */
namespace GaldaTix.MapMarket {
    using System;
    using System.Drawing;
    using System.Windows.Forms;

#pragma warning disable 414

    public class ProgressForm : Form {
        #region Events

        public event EventHandler<ProgressCanceledEventArgs> ProgressCanceled;

        #endregion

        /// <summary>
        /// Mouse press in the non-client area; its WParam holds the hit-test code, and HTCLOSE
        /// below marks the title-bar close button.
        /// </summary>
        private const int WM_NCLBUTTONDOWN = 0xA1;

        private readonly IntPtr HTCLOSE = new IntPtr(20);

        private bool canCanceled = true;
        private object userState;

        public ProgressForm() {
            this.InitializeComponent();
        }

        public int Minimum {
            get { return _progessBar.Minimum; }
            set { _progessBar.Minimum = value; }
        }

        public int Maximum {
            get { return _progessBar.Maximum; }
            set { _progessBar.Maximum = value; }
        }

        public bool CanCanceled {
            get { return this.canCanceled; }
            set { this.canCanceled = value; }
        }

        public object UserState {
            get { return this.userState; }
            set { this.userState = value; }
        }

        public string Caption {
            get { return this.Text; }
            set { this.Text = value; }
        }

        public int Value {
            get { return this._progessBar.Value; }
            set { this._progessBar.Value = value; }
        }

        public string Message {
            get { return this.lblMessage.Text; }
            set { this.lblMessage.Text = value; }
        }

        /// <summary>
        /// Passes null, so this overload always throws ArgumentNullException; callers must supply
        /// an owner window.
        /// </summary>
        public new void Show() {
            this.Show(null);
        }

        public new void Show(IWin32Window owner) {
            if (owner == null) {
                throw new ArgumentNullException("owner");
            }

            // Если-бы мы имели дело с "нативным" приложением, то следующее можно 
            // было бы выразить так: this.Owner = Win32Api.IwnFromHWnd(owner.Handle) 
            // В .Net-е такая возможность была растеряна - приходится обходить:	
            this.Owner = (Form) Control.FromHandle(owner.Handle);
            // Owner is set first because centring is done relative to it; the owner's handle must
            // belong to a Form, or the cast above fails.
            this.CenterToParent();
            base.Show(owner);
        }

        private void btnCancel_Click(object sender, EventArgs e) {
            if (!this.CanCanceled || this.ProgressCanceled == null) {
                return;
            }
            this.ProgressCanceled(this, new ProgressCanceledEventArgs(this.userState));
        }

        [System.Security.Permissions.SecurityPermissionAttribute
         (System.Security.Permissions.SecurityAction.LinkDemand,
          Flags = System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)]
        protected override void WndProc(ref Message m) {
            // A press on the close button is never passed to the base handler, so the default
            // close does not start. The press only raises ProgressCanceled, and it is simply
            // swallowed when cancelling is off or no one listens.
            if (m.Msg == WM_NCLBUTTONDOWN
                && m.WParam == this.HTCLOSE) {
                    if (!this.CanCanceled
                        || this.ProgressCanceled == null) {
                        return;
                    }

                    this.ProgressCanceled(this, new ProgressCanceledEventArgs(this.userState));
                }
                else {
                    base.WndProc(ref m);
                }
        }

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ProgressBar _progessBar;
        private System.Windows.Forms.Label lblMessage;
        private System.Windows.Forms.Button btnCancel;

        private void InitializeComponent() {
            this._progessBar = new System.Windows.Forms.ProgressBar();
            this.lblMessage = new System.Windows.Forms.Label();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // _progessBar
            // 
            this._progessBar.Location = new System.Drawing.Point(12, 35);
            this._progessBar.Name = "_progessBar";
            this._progessBar.Size = new System.Drawing.Size(331, 23);
            this._progessBar.Step = 1;
            this._progessBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this._progessBar.TabIndex = 0;
            // 
            // lblMessage
            // 
            this.lblMessage.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lblMessage.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.lblMessage.Location = new System.Drawing.Point(12, 9);
            this.lblMessage.Name = "lblMessage";
            this.lblMessage.Size = new System.Drawing.Size(331, 23);
            this.lblMessage.TabIndex = 1;
            this.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(140, 73);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Отмена";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // ProgressForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.ClientSize = new System.Drawing.Size(355, 106);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.lblMessage);
            this.Controls.Add(this._progessBar);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ProgressForm";
            this.ShowInTaskbar = false;
            this.Text = "ProgressForm";
            this.TopMost = true;
            this.ResumeLayout(false);
        }

        protected override void Dispose(bool disposing) {
            if (disposing && this.components != null)
                this.components.Dispose();
            base.Dispose(disposing);
        }
    }

#pragma warning restore
}
