using System;

namespace GaldaTix.Controls
{
	partial class SelectDeselect
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if(disposing && components != null)
				components.Dispose();

			base.Dispose(disposing);
		}

		#region Component Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.btnBlack = new System.Windows.Forms.Button();
			this.btnWhite = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// btnBlack
			// 
			this.btnBlack.BackColor = System.Drawing.Color.Black;
			this.btnBlack.Location = new System.Drawing.Point(0, 0);
			this.btnBlack.Name = "btnBlack";
			this.btnBlack.Size = new System.Drawing.Size(75, 10);
			this.btnBlack.TabIndex = 0;
			this.btnBlack.Text = "btnBlack";
			this.btnBlack.UseVisualStyleBackColor = false;
			this.btnBlack.Click += new System.EventHandler(this.btnBlack_Click);
			// 
			// btnWhite
			// 
			this.btnWhite.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.btnWhite.BackColor = System.Drawing.Color.White;
			this.btnWhite.Location = new System.Drawing.Point(75, 0);
			this.btnWhite.Name = "btnWhite";
			this.btnWhite.Size = new System.Drawing.Size(75, 10);
			this.btnWhite.TabIndex = 0;
			this.btnWhite.UseVisualStyleBackColor = false;
			this.btnWhite.Click += new System.EventHandler(this.btnWhite_Click);
			// 
			// SelectDeselect
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
			this.Controls.Add(this.btnWhite);
			this.Controls.Add(this.btnBlack);
			this.Name = "SelectDeselect";
			this.Size = new System.Drawing.Size(151, 10);
			this.ResumeLayout(false);

		}

		#endregion

		private System.Windows.Forms.Button btnBlack;
		private System.Windows.Forms.Button btnWhite;
	}
}
