<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Новая_запись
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
        Me.Надпись_Наименование = New System.Windows.Forms.Label
        Me.Наименование = New System.Windows.Forms.TextBox
        Me.Запись_фильтра = New System.Windows.Forms.Button
        Me.Выход = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Надпись_Наименование
        '
        Me.Надпись_Наименование.AutoSize = True
        Me.Надпись_Наименование.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_Наименование.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_Наименование.Location = New System.Drawing.Point(0, 27)
        Me.Надпись_Наименование.Name = "Надпись_Наименование"
        Me.Надпись_Наименование.Size = New System.Drawing.Size(95, 13)
        Me.Надпись_Наименование.TabIndex = 10
        Me.Надпись_Наименование.Text = "Наименование"
        '
        'Наименование
        '
        Me.Наименование.Location = New System.Drawing.Point(2, 43)
        Me.Наименование.Name = "Наименование"
        Me.Наименование.Size = New System.Drawing.Size(417, 20)
        Me.Наименование.TabIndex = 1
        '
        'Запись_фильтра
        '
        Me.Запись_фильтра.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Запись_фильтра.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Запись_фильтра.Image = My.Resources.Записать24
        Me.Запись_фильтра.Location = New System.Drawing.Point(333, 4)
        Me.Запись_фильтра.Name = "Запись_фильтра"
        Me.Запись_фильтра.Size = New System.Drawing.Size(40, 33)
        Me.Запись_фильтра.TabIndex = 2
        Me.Запись_фильтра.Tag = "Запись_фильтра"
        Me.Запись_фильтра.UseVisualStyleBackColor = True
        '
        'Выход
        '
        Me.Выход.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Выход.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Выход.Image = My.Resources.Выход_22х22
        Me.Выход.Location = New System.Drawing.Point(379, 4)
        Me.Выход.Name = "Выход"
        Me.Выход.Size = New System.Drawing.Size(40, 33)
        Me.Выход.TabIndex = 3
        Me.Выход.UseVisualStyleBackColor = False
        '
        'Новая_запись
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(422, 62)
        Me.Controls.Add(Me.Запись_фильтра)
        Me.Controls.Add(Me.Выход)
        Me.Controls.Add(Me.Надпись_Наименование)
        Me.Controls.Add(Me.Наименование)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Новая_запись"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Новая запись"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Надпись_Наименование As System.Windows.Forms.Label
    Friend WithEvents Наименование As System.Windows.Forms.TextBox
    Friend WithEvents Запись_фильтра As System.Windows.Forms.Button
    Friend WithEvents Выход As System.Windows.Forms.Button
End Class
