namespace GaldaTix.MapMarket
{
  partial class TransportInfoForm
  {
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.lblPackAndUnloadCount = new C1.Win.C1SuperTooltip.C1SuperLabel();
      this.weightCapacityViewer = new GaldaTix.MapMarket.WeightCapacityView();
      this.SuspendLayout();
      // 
      // lblPackAndUnloadCount
      // 
      this.lblPackAndUnloadCount.AutoSize = true;
      this.lblPackAndUnloadCount.Font = new System.Drawing.Font( "Microsoft Sans Serif", 10F );
      this.lblPackAndUnloadCount.Location = new System.Drawing.Point( 0, 27 );
      this.lblPackAndUnloadCount.Name = "lblPackAndUnloadCount";
      this.lblPackAndUnloadCount.Size = new System.Drawing.Size( 10, 23 );
      this.lblPackAndUnloadCount.TabIndex = 3;
      this.lblPackAndUnloadCount.UseMnemonic = true;
      // 
      // weightCapacityViewer
      // 
      this.weightCapacityViewer.Active = false;
      this.weightCapacityViewer.AfterText = null;
      this.weightCapacityViewer.AutoSize = true;
      this.weightCapacityViewer.BeforeText = null;
      this.weightCapacityViewer.Capacity = 5F;
      this.weightCapacityViewer.Font = new System.Drawing.Font( "Microsoft Sans Serif", 10F );
      this.weightCapacityViewer.Location = new System.Drawing.Point( 0, 0 );
      this.weightCapacityViewer.Margin = new System.Windows.Forms.Padding( 4, 5, 4, 5 );
      this.weightCapacityViewer.Name = "weightCapacityViewer";
      this.weightCapacityViewer.NormalColor = System.Drawing.Color.Black;
      this.weightCapacityViewer.OverloadCapacity = false;
      this.weightCapacityViewer.OverloadColor = System.Drawing.Color.Red;
      this.weightCapacityViewer.OverloadWeight = false;
      this.weightCapacityViewer.ShowCapacity = true;
      this.weightCapacityViewer.ShowWeight = true;
      this.weightCapacityViewer.Size = new System.Drawing.Size( 398, 27 );
      this.weightCapacityViewer.TabIndex = 2;
      this.weightCapacityViewer.Weight = 6F;
      // 
      // TransportInfoForm
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.BackColor = System.Drawing.Color.FromArgb( ( (int)( ( (byte)( 192 ) ) ) ), ( (int)( ( (byte)( 220 ) ) ) ), ( (int)( ( (byte)( 192 ) ) ) ) );
      this.ClientSize = new System.Drawing.Size( 422, 32 );
      this.Controls.Add( this.lblPackAndUnloadCount );
      this.Controls.Add( this.weightCapacityViewer );
      this.DoubleBuffered = true;
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
      this.Name = "TransportInfoForm";
      this.ShowInTaskbar = false;
      this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
      this.Load += new System.EventHandler( this.TransportInfoForm_Load );
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler( this.TransportInfoForm_FormClosing );
      this.ResumeLayout( false );
      this.PerformLayout();

    }

    #endregion

    public WeightCapacityView weightCapacityViewer;
    public C1.Win.C1SuperTooltip.C1SuperLabel lblPackAndUnloadCount;
  }
}
