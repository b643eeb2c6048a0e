<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Работа_с_таблицей
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Работа_с_таблицей))
        Me.Надпись_Наименование = New System.Windows.Forms.Label()
        Me.Наименование = New System.Windows.Forms.TextBox()
        Me.Список = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.Удалить = New System.Windows.Forms.Button()
        Me.Выход = New System.Windows.Forms.Button()
        Me.sharedFilterCheckBox = New System.Windows.Forms.CheckBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.duplicateButton = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.defaultFilterCheckBox = New System.Windows.Forms.CheckBox()
        CType(Me.Список, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Надпись_Наименование
        '
        Me.Надпись_Наименование.AutoSize = True
        Me.Надпись_Наименование.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_Наименование.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_Наименование.Location = New System.Drawing.Point(3, 39)
        Me.Надпись_Наименование.Name = "Надпись_Наименование"
        Me.Надпись_Наименование.Size = New System.Drawing.Size(99, 13)
        Me.Надпись_Наименование.TabIndex = 34
        Me.Надпись_Наименование.Text = "Наименование:"
        '
        'Наименование
        '
        Me.Наименование.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Наименование.Location = New System.Drawing.Point(3, 55)
        Me.Наименование.Name = "Наименование"
        Me.Наименование.Size = New System.Drawing.Size(420, 20)
        Me.Наименование.TabIndex = 0
        '
        'Список
        '
        Me.Список.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Список.ColumnInfo = "10,1,0,0,0,85,Columns:"
        Me.Список.Location = New System.Drawing.Point(3, 3)
        Me.Список.Name = "Список"
        Me.Список.Rows.DefaultSize = 17
        Me.Список.Size = New System.Drawing.Size(344, 383)
        Me.Список.StyleInfo = resources.GetString("Список.StyleInfo")
        Me.Список.TabIndex = 0
        Me.Список.Text = "C1FlexGrid1"
        Me.Список.Tree.Indent = 16
        '
        'Удалить
        '
        Me.Удалить.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Удалить.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Удалить.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Удалить.Image = My.Resources.Resources.Удалить22х22
        Me.Удалить.Location = New System.Drawing.Point(337, 3)
        Me.Удалить.Name = "Удалить"
        Me.Удалить.Size = New System.Drawing.Size(40, 33)
        Me.Удалить.TabIndex = 2
        Me.Удалить.UseVisualStyleBackColor = True
        '
        'Выход
        '
        Me.Выход.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Выход.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Выход.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Выход.Image = My.Resources.Resources.Выход_22х22
        Me.Выход.Location = New System.Drawing.Point(383, 3)
        Me.Выход.Name = "Выход"
        Me.Выход.Size = New System.Drawing.Size(40, 33)
        Me.Выход.TabIndex = 3
        Me.Выход.UseVisualStyleBackColor = False
        '
        'sharedFilterCheckBox
        '
        Me.sharedFilterCheckBox.AutoSize = True
        Me.sharedFilterCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.sharedFilterCheckBox.Location = New System.Drawing.Point(3, 81)
        Me.sharedFilterCheckBox.Name = "sharedFilterCheckBox"
        Me.sharedFilterCheckBox.Size = New System.Drawing.Size(122, 17)
        Me.sharedFilterCheckBox.TabIndex = 1
        Me.sharedFilterCheckBox.Text = "Общедоступный"
        Me.sharedFilterCheckBox.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Size = New System.Drawing.Size(780, 418)
        Me.SplitContainer1.SplitterDistance = 350
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.duplicateButton)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Список)
        Me.SplitContainer1.Panel1MinSize = 150
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Наименование)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Удалить)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Выход)
        Me.SplitContainer1.Panel2.Controls.Add(Me.defaultFilterCheckBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.sharedFilterCheckBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Надпись_Наименование)
        Me.SplitContainer1.Panel2MinSize = 150
        Me.SplitContainer1.TabIndex = 38
        '
        'duplicateButton
        '
        Me.duplicateButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.duplicateButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.duplicateButton.Image = My.Resources.Resources.По_образцу_11_2
        Me.duplicateButton.Location = New System.Drawing.Point(308, 392)
        Me.duplicateButton.Name = "duplicateButton"
        Me.duplicateButton.Size = New System.Drawing.Size(40, 23)
        Me.duplicateButton.TabIndex = 1
        Me.duplicateButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label1.Location = New System.Drawing.Point(209, 397)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(93, 13)
        Me.Label1.TabIndex = 37
        Me.Label1.Text = "Дублирование"
        '
        'defaultFilterCheckBox
        '
        Me.defaultFilterCheckBox.AutoSize = True
        Me.defaultFilterCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.defaultFilterCheckBox.Location = New System.Drawing.Point(3, 104)
        Me.defaultFilterCheckBox.Name = "defaultFilterCheckBox"
        Me.defaultFilterCheckBox.Size = New System.Drawing.Size(111, 17)
        Me.defaultFilterCheckBox.TabIndex = 1
        Me.defaultFilterCheckBox.Text = "По умолчанию"
        Me.defaultFilterCheckBox.UseVisualStyleBackColor = True
        '
        'Работа_с_таблицей
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(780, 418)
        Me.Controls.Add(Me.SplitContainer1)
        Me.DoubleBuffered = True
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 250)
        Me.Name = "Работа_с_таблицей"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Работа_с_таблицей"
        CType(Me.Список, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Удалить As System.Windows.Forms.Button
    Friend WithEvents Надпись_Наименование As System.Windows.Forms.Label
    Friend WithEvents Наименование As System.Windows.Forms.TextBox
    Friend WithEvents Выход As System.Windows.Forms.Button
    Friend WithEvents Список As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents sharedFilterCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents duplicateButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents defaultFilterCheckBox As System.Windows.Forms.CheckBox
End Class
