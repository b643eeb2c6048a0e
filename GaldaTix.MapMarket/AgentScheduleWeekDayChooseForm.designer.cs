namespace GaldaTix.MapMarket {
  using System;
  using System.ComponentModel;
  using System.Windows.Forms;
  
  
  /// <summary>
  /// Форма для выбора дней недели для посещения
  /// </summary>
  public partial class AgentScheduleWeekDayChooseForm {
    
    /// <summary>
    /// Обязательная переменная конструктора.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    private System.Windows.Forms.Button окButton;
    private System.Windows.Forms.Button отменаButton;
    private System.Windows.Forms.CheckBox понедельникCheckBox;
    private System.Windows.Forms.CheckBox вторникCheckBox;
    private System.Windows.Forms.CheckBox средаCheckBox;
    private System.Windows.Forms.CheckBox четвергCheckBox;
    private System.Windows.Forms.CheckBox субботаCheckBox;
    private System.Windows.Forms.CheckBox пятницаCheckBox;
    private System.Windows.Forms.CheckBox воскресеньеCheckBox;
    private System.Windows.Forms.Label textLabel;
    private System.Windows.Forms.Label label2;
    private System.Windows.Forms.Label понедельникLabel;
    private System.Windows.Forms.Label вторникLabel;
    private System.Windows.Forms.Label средаLabel;
    private System.Windows.Forms.Label четвергLabel;
    private System.Windows.Forms.Label пятницаLabel;
    private System.Windows.Forms.Label субботаLabel;
    private System.Windows.Forms.Label воскресеньеLabel;
    
    /// <summary>
    /// Освободить все используемые ресурсы.
    /// </summary>
    /// <param name="disposing">истинно, если управляемый ресурс должен быть удален; иначе ложно.</param>
    protected override void Dispose(bool disposing) {
      if ((disposing 
            && (this.components != null))) {
        this.components.Dispose();
      }
      base.Dispose(disposing);
    }
    
    /// <summary>
    /// Требуемый метод для поддержки конструктора — не изменяйте 
    /// содержимое этого метода с помощью редактора кода.
    /// </summary>
    private void InitializeComponent() {
      this.окButton = new System.Windows.Forms.Button();
      this.отменаButton = new System.Windows.Forms.Button();
      this.понедельникCheckBox = new System.Windows.Forms.CheckBox();
      this.вторникCheckBox = new System.Windows.Forms.CheckBox();
      this.средаCheckBox = new System.Windows.Forms.CheckBox();
      this.четвергCheckBox = new System.Windows.Forms.CheckBox();
      this.субботаCheckBox = new System.Windows.Forms.CheckBox();
      this.пятницаCheckBox = new System.Windows.Forms.CheckBox();
      this.воскресеньеCheckBox = new System.Windows.Forms.CheckBox();
      this.textLabel = new System.Windows.Forms.Label();
      this.label2 = new System.Windows.Forms.Label();
      this.понедельникLabel = new System.Windows.Forms.Label();
      this.вторникLabel = new System.Windows.Forms.Label();
      this.средаLabel = new System.Windows.Forms.Label();
      this.четвергLabel = new System.Windows.Forms.Label();
      this.пятницаLabel = new System.Windows.Forms.Label();
      this.субботаLabel = new System.Windows.Forms.Label();
      this.воскресеньеLabel = new System.Windows.Forms.Label();
      this.SuspendLayout();
      // 
      // окButton
      // 
      this.окButton.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.окButton.Location = new System.Drawing.Point(66, 228);
      this.окButton.Name = "окButton";
      this.окButton.Size = new System.Drawing.Size(75, 23);
      this.окButton.TabIndex = 0;
      this.окButton.Text = "ОК";
      this.окButton.UseVisualStyleBackColor = true;
      // 
      // отменаButton
      // 
      this.отменаButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.отменаButton.Location = new System.Drawing.Point(155, 228);
      this.отменаButton.Name = "отменаButton";
      this.отменаButton.Size = new System.Drawing.Size(75, 23);
      this.отменаButton.TabIndex = 1;
      this.отменаButton.Text = "Отмена";
      this.отменаButton.UseVisualStyleBackColor = true;
      // 
      // понедельникCheckBox
      // 
      this.понедельникCheckBox.AutoSize = true;
      this.понедельникCheckBox.Enabled = false;
      this.понедельникCheckBox.Location = new System.Drawing.Point(104, 45);
      this.понедельникCheckBox.Name = "понедельникCheckBox";
      this.понедельникCheckBox.Size = new System.Drawing.Size(94, 17);
      this.понедельникCheckBox.TabIndex = 2;
      this.понедельникCheckBox.Text = "Понедельник";
      this.понедельникCheckBox.UseVisualStyleBackColor = true;
      this.понедельникCheckBox.CheckedChanged += new System.EventHandler(this.понедельникCheckBox_CheckedChanged);
      // 
      // вторникCheckBox
      // 
      this.вторникCheckBox.AutoSize = true;
      this.вторникCheckBox.Enabled = false;
      this.вторникCheckBox.Location = new System.Drawing.Point(104, 68);
      this.вторникCheckBox.Name = "вторникCheckBox";
      this.вторникCheckBox.Size = new System.Drawing.Size(68, 17);
      this.вторникCheckBox.TabIndex = 2;
      this.вторникCheckBox.Text = "Вторник";
      this.вторникCheckBox.UseVisualStyleBackColor = true;
      this.вторникCheckBox.CheckedChanged += new System.EventHandler(this.вторникCheckBox_CheckedChanged);
      // 
      // средаCheckBox
      // 
      this.средаCheckBox.AutoSize = true;
      this.средаCheckBox.Enabled = false;
      this.средаCheckBox.Location = new System.Drawing.Point(104, 91);
      this.средаCheckBox.Name = "средаCheckBox";
      this.средаCheckBox.Size = new System.Drawing.Size(57, 17);
      this.средаCheckBox.TabIndex = 2;
      this.средаCheckBox.Text = "Среда";
      this.средаCheckBox.UseVisualStyleBackColor = true;
      this.средаCheckBox.CheckedChanged += new System.EventHandler(this.средаCheckBox_CheckedChanged);
      // 
      // четвергCheckBox
      // 
      this.четвергCheckBox.AutoSize = true;
      this.четвергCheckBox.Enabled = false;
      this.четвергCheckBox.Location = new System.Drawing.Point(104, 114);
      this.четвергCheckBox.Name = "четвергCheckBox";
      this.четвергCheckBox.Size = new System.Drawing.Size(68, 17);
      this.четвергCheckBox.TabIndex = 2;
      this.четвергCheckBox.Text = "Четверг";
      this.четвергCheckBox.UseVisualStyleBackColor = true;
      this.четвергCheckBox.CheckedChanged += new System.EventHandler(this.четвергCheckBox_CheckedChanged);
      // 
      // субботаCheckBox
      // 
      this.субботаCheckBox.AutoSize = true;
      this.субботаCheckBox.Enabled = false;
      this.субботаCheckBox.Location = new System.Drawing.Point(104, 160);
      this.субботаCheckBox.Name = "субботаCheckBox";
      this.субботаCheckBox.Size = new System.Drawing.Size(67, 17);
      this.субботаCheckBox.TabIndex = 2;
      this.субботаCheckBox.Text = "Суббота";
      this.субботаCheckBox.UseVisualStyleBackColor = true;
      this.субботаCheckBox.CheckedChanged += new System.EventHandler(this.субботаCheckBox_CheckedChanged);
      // 
      // пятницаCheckBox
      // 
      this.пятницаCheckBox.AutoSize = true;
      this.пятницаCheckBox.Enabled = false;
      this.пятницаCheckBox.Location = new System.Drawing.Point(104, 137);
      this.пятницаCheckBox.Name = "пятницаCheckBox";
      this.пятницаCheckBox.Size = new System.Drawing.Size(69, 17);
      this.пятницаCheckBox.TabIndex = 2;
      this.пятницаCheckBox.Text = "Пятница";
      this.пятницаCheckBox.UseVisualStyleBackColor = true;
      this.пятницаCheckBox.CheckedChanged += new System.EventHandler(this.пятницаCheckBox_CheckedChanged);
      // 
      // воскресеньеCheckBox
      // 
      this.воскресеньеCheckBox.AutoSize = true;
      this.воскресеньеCheckBox.Enabled = false;
      this.воскресеньеCheckBox.Location = new System.Drawing.Point(104, 183);
      this.воскресеньеCheckBox.Name = "воскресеньеCheckBox";
      this.воскресеньеCheckBox.Size = new System.Drawing.Size(93, 17);
      this.воскресеньеCheckBox.TabIndex = 2;
      this.воскресеньеCheckBox.Text = "Воскресенье";
      this.воскресеньеCheckBox.UseVisualStyleBackColor = true;
      this.воскресеньеCheckBox.CheckedChanged += new System.EventHandler(this.воскресеньеCheckBox_CheckedChanged);
      // 
      // textLabel
      // 
      this.textLabel.Location = new System.Drawing.Point(12, 9);
      this.textLabel.Name = "textLabel";
      this.textLabel.Size = new System.Drawing.Size(273, 23);
      this.textLabel.TabIndex = 3;
      this.textLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
      // 
      // label2
      // 
      this.label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.label2.Location = new System.Drawing.Point(15, 212);
      this.label2.Name = "label2";
      this.label2.Size = new System.Drawing.Size(270, 2);
      this.label2.TabIndex = 4;
      // 
      // понедельникLabel
      // 
      this.понедельникLabel.Location = new System.Drawing.Point(81, 45);
      this.понедельникLabel.Name = "понедельникLabel";
      this.понедельникLabel.Size = new System.Drawing.Size(17, 17);
      this.понедельникLabel.TabIndex = 5;
      // 
      // вторникLabel
      // 
      this.вторникLabel.Location = new System.Drawing.Point(81, 68);
      this.вторникLabel.Name = "вторникLabel";
      this.вторникLabel.Size = new System.Drawing.Size(17, 17);
      this.вторникLabel.TabIndex = 5;
      // 
      // средаLabel
      // 
      this.средаLabel.Location = new System.Drawing.Point(81, 91);
      this.средаLabel.Name = "средаLabel";
      this.средаLabel.Size = new System.Drawing.Size(17, 17);
      this.средаLabel.TabIndex = 5;
      // 
      // четвергLabel
      // 
      this.четвергLabel.Location = new System.Drawing.Point(81, 114);
      this.четвергLabel.Name = "четвергLabel";
      this.четвергLabel.Size = new System.Drawing.Size(17, 17);
      this.четвергLabel.TabIndex = 5;
      // 
      // пятницаLabel
      // 
      this.пятницаLabel.Location = new System.Drawing.Point(81, 137);
      this.пятницаLabel.Name = "пятницаLabel";
      this.пятницаLabel.Size = new System.Drawing.Size(17, 17);
      this.пятницаLabel.TabIndex = 5;
      // 
      // субботаLabel
      // 
      this.субботаLabel.Location = new System.Drawing.Point(81, 160);
      this.субботаLabel.Name = "субботаLabel";
      this.субботаLabel.Size = new System.Drawing.Size(17, 17);
      this.субботаLabel.TabIndex = 5;
      // 
      // воскресеньеLabel
      // 
      this.воскресеньеLabel.Location = new System.Drawing.Point(81, 183);
      this.воскресеньеLabel.Name = "воскресеньеLabel";
      this.воскресеньеLabel.Size = new System.Drawing.Size(17, 17);
      this.воскресеньеLabel.TabIndex = 5;
      // 
      // AgentScheduleWeekDayChooseForm
      // 
      this.AcceptButton = this.окButton;
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.CancelButton = this.отменаButton;
      this.ClientSize = new System.Drawing.Size(297, 263);
      this.Controls.Add(this.воскресеньеLabel);
      this.Controls.Add(this.субботаLabel);
      this.Controls.Add(this.пятницаLabel);
      this.Controls.Add(this.четвергLabel);
      this.Controls.Add(this.средаLabel);
      this.Controls.Add(this.вторникLabel);
      this.Controls.Add(this.понедельникLabel);
      this.Controls.Add(this.label2);
      this.Controls.Add(this.textLabel);
      this.Controls.Add(this.понедельникCheckBox);
      this.Controls.Add(this.воскресеньеCheckBox);
      this.Controls.Add(this.средаCheckBox);
      this.Controls.Add(this.отменаButton);
      this.Controls.Add(this.четвергCheckBox);
      this.Controls.Add(this.окButton);
      this.Controls.Add(this.вторникCheckBox);
      this.Controls.Add(this.субботаCheckBox);
      this.Controls.Add(this.пятницаCheckBox);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "AgentScheduleWeekDayChooseForm";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "Изменение дней недели для посещения";
      this.ResumeLayout(false);
      this.PerformLayout();

    }
  }
}
