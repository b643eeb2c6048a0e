<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Работа_с_фильтром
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Работа_с_фильтром))
        Me.Дерево = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.Список = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.Знак = New C1.Win.C1List.C1Combo()
        Me.Значение = New System.Windows.Forms.TextBox()
        Me.Надпись_Введите_значение = New System.Windows.Forms.Label()
        Me.Выделить_все = New System.Windows.Forms.Button()
        Me.Снять_выделение = New System.Windows.Forms.Button()
        Me.Значение1 = New System.Windows.Forms.TextBox()
        Me.Надпись_Значение_с = New System.Windows.Forms.Label()
        Me.Надпись_по = New System.Windows.Forms.Label()
        Me.Значение2 = New System.Windows.Forms.TextBox()
        Me.Работа_с_интервалами_дат = New System.Windows.Forms.Button()
        Me.КонечнаяДата = New C1.Win.C1Input.C1DateEdit()
        Me.Надпись_КонечнаяДата = New System.Windows.Forms.Label()
        Me.НачальнаяДата = New C1.Win.C1Input.C1DateEdit()
        Me.Надпись_НачальнаяДата = New System.Windows.Forms.Label()
        Me.Время2 = New C1.Win.C1Input.C1DateEdit()
        Me.Надпись_Время2 = New System.Windows.Forms.Label()
        Me.Время1 = New C1.Win.C1Input.C1DateEdit()
        Me.Надпись_Время1 = New System.Windows.Forms.Label()
        Me.Да_нет = New System.Windows.Forms.GroupBox()
        Me.Не_важно = New System.Windows.Forms.RadioButton()
        Me.Нет = New System.Windows.Forms.RadioButton()
        Me.Да = New System.Windows.Forms.RadioButton()
        Me.Сохраненные_фильтры = New C1.Win.C1List.C1Combo()
        Me.Надпись_Сохраненные_фильтры = New System.Windows.Forms.Label()
        Me.Работа_с_сохраненными_фильтрами = New System.Windows.Forms.Button()
        Me.Запись_фильтра = New System.Windows.Forms.Button()
        Me.Удалить = New System.Windows.Forms.Button()
        Me.Фильтр = New System.Windows.Forms.Button()
        Me.Выход = New System.Windows.Forms.Button()
        CType(Me.Дерево, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Список, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Знак, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.КонечнаяДата, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.НачальнаяДата, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Время2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Время1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Да_нет.SuspendLayout()
        CType(Me.Сохраненные_фильтры, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Дерево
        '
        Me.Дерево.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.Rows
        Me.Дерево.AllowEditing = False
        Me.Дерево.AutoGenerateColumns = False
        Me.Дерево.AutoResize = False
        Me.Дерево.ColumnInfo = "10,1,0,0,0,85,Columns:"
        Me.Дерево.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.Solid
        Me.Дерево.Location = New System.Drawing.Point(8, 30)
        Me.Дерево.Name = "Дерево"
        Me.Дерево.Rows.DefaultSize = 17
        Me.Дерево.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox
        Me.Дерево.Size = New System.Drawing.Size(401, 412)
        Me.Дерево.StyleInfo = resources.GetString("Дерево.StyleInfo")
        Me.Дерево.TabIndex = 0
        Me.Дерево.Text = "C1FlexGrid1"
        Me.Дерево.Tree.Indent = 16
        '
        'Список
        '
        Me.Список.ColumnInfo = "10,1,0,0,0,85,Columns:"
        Me.Список.Location = New System.Drawing.Point(415, 352)
        Me.Список.Name = "Список"
        Me.Список.Rows.DefaultSize = 17
        Me.Список.Size = New System.Drawing.Size(365, 47)
        Me.Список.StyleInfo = resources.GetString("Список.StyleInfo")
        Me.Список.TabIndex = 5
        Me.Список.Text = "C1FlexGrid1"
        Me.Список.Tree.Indent = 16
        '
        'Знак
        '
        Me.Знак.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.Знак.AllowSort = False
        Me.Знак.AutoDropDown = True
        Me.Знак.Caption = ""
        Me.Знак.CaptionHeight = 17
        Me.Знак.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.Знак.ColumnCaptionHeight = 17
        Me.Знак.ColumnFooterHeight = 17
        Me.Знак.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.Знак.ContentHeight = 16
        Me.Знак.DataMode = C1.Win.C1List.DataModeEnum.AddItem
        Me.Знак.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.Знак.EditorBackColor = System.Drawing.SystemColors.Window
        Me.Знак.EditorFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Знак.EditorForeColor = System.Drawing.SystemColors.WindowText
        Me.Знак.EditorHeight = 16
        Me.Знак.Images.Add(CType(resources.GetObject("Знак.Images"), System.Drawing.Image))
        Me.Знак.ItemHeight = 15
        Me.Знак.Location = New System.Drawing.Point(415, 41)
        Me.Знак.MatchEntryTimeout = CType(2000, Long)
        Me.Знак.MaxDropDownItems = CType(10, Short)
        Me.Знак.MaxLength = 32767
        Me.Знак.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.Знак.Name = "Знак"
        Me.Знак.RowDivider.Color = System.Drawing.Color.DarkGray
        Me.Знак.RowDivider.Style = C1.Win.C1List.LineStyleEnum.None
        Me.Знак.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.Знак.Size = New System.Drawing.Size(261, 22)
        Me.Знак.TabIndex = 6
        Me.Знак.PropBag = resources.GetString("Знак.PropBag")
        '
        'Значение
        '
        Me.Значение.Location = New System.Drawing.Point(415, 142)
        Me.Значение.Name = "Значение"
        Me.Значение.Size = New System.Drawing.Size(365, 20)
        Me.Значение.TabIndex = 7
        '
        'Надпись_Введите_значение
        '
        Me.Надпись_Введите_значение.AutoSize = True
        Me.Надпись_Введите_значение.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_Введите_значение.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_Введите_значение.Location = New System.Drawing.Point(412, 126)
        Me.Надпись_Введите_значение.Name = "Надпись_Введите_значение"
        Me.Надпись_Введите_значение.Size = New System.Drawing.Size(119, 13)
        Me.Надпись_Введите_значение.TabIndex = 8
        Me.Надпись_Введите_значение.Text = "Введите значение:"
        '
        'Выделить_все
        '
        Me.Выделить_все.BackColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(110, Byte), Integer))
        Me.Выделить_все.Location = New System.Drawing.Point(415, 405)
        Me.Выделить_все.Name = "Выделить_все"
        Me.Выделить_все.Size = New System.Drawing.Size(130, 10)
        Me.Выделить_все.TabIndex = 9
        Me.Выделить_все.Text = "Button1"
        Me.Выделить_все.UseVisualStyleBackColor = False
        '
        'Снять_выделение
        '
        Me.Снять_выделение.BackColor = System.Drawing.Color.White
        Me.Снять_выделение.Location = New System.Drawing.Point(651, 405)
        Me.Снять_выделение.Name = "Снять_выделение"
        Me.Снять_выделение.Size = New System.Drawing.Size(129, 10)
        Me.Снять_выделение.TabIndex = 10
        Me.Снять_выделение.Text = "Button1"
        Me.Снять_выделение.UseVisualStyleBackColor = False
        '
        'Значение1
        '
        Me.Значение1.Location = New System.Drawing.Point(496, 180)
        Me.Значение1.Name = "Значение1"
        Me.Значение1.Size = New System.Drawing.Size(72, 20)
        Me.Значение1.TabIndex = 11
        Me.Значение1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Надпись_Значение_с
        '
        Me.Надпись_Значение_с.AutoSize = True
        Me.Надпись_Значение_с.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_Значение_с.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_Значение_с.Location = New System.Drawing.Point(412, 183)
        Me.Надпись_Значение_с.Name = "Надпись_Значение_с"
        Me.Надпись_Значение_с.Size = New System.Drawing.Size(78, 13)
        Me.Надпись_Значение_с.TabIndex = 12
        Me.Надпись_Значение_с.Text = "Значение с:"
        '
        'Надпись_по
        '
        Me.Надпись_по.AutoSize = True
        Me.Надпись_по.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_по.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_по.Location = New System.Drawing.Point(574, 183)
        Me.Надпись_по.Name = "Надпись_по"
        Me.Надпись_по.Size = New System.Drawing.Size(25, 13)
        Me.Надпись_по.TabIndex = 14
        Me.Надпись_по.Text = "по:"
        '
        'Значение2
        '
        Me.Значение2.Location = New System.Drawing.Point(605, 180)
        Me.Значение2.Name = "Значение2"
        Me.Значение2.Size = New System.Drawing.Size(71, 20)
        Me.Значение2.TabIndex = 13
        Me.Значение2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Работа_с_интервалами_дат
        '
        Me.Работа_с_интервалами_дат.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Работа_с_интервалами_дат.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Работа_с_интервалами_дат.Location = New System.Drawing.Point(733, 219)
        Me.Работа_с_интервалами_дат.Name = "Работа_с_интервалами_дат"
        Me.Работа_с_интервалами_дат.Size = New System.Drawing.Size(18, 19)
        Me.Работа_с_интервалами_дат.TabIndex = 21
        Me.Работа_с_интервалами_дат.Text = "... "
        Me.Работа_с_интервалами_дат.UseVisualStyleBackColor = False
        '
        'КонечнаяДата
        '
        Me.КонечнаяДата.Calendar.AnnuallyBoldedDates = New Date(-1) {}
        Me.КонечнаяДата.Calendar.BoldedDates = New Date(-1) {}
        Me.КонечнаяДата.Calendar.ClearText = "&Clear"
        Me.КонечнаяДата.Calendar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.КонечнаяДата.Calendar.Margin = New System.Windows.Forms.Padding(0)
        Me.КонечнаяДата.Calendar.MonthlyBoldedDates = New Date(-1) {}
        Me.КонечнаяДата.Calendar.SelectedDate = New Date(2008, 2, 13, 0, 0, 0, 0)
        Me.КонечнаяДата.Calendar.TodayText = "&Today"
        Me.КонечнаяДата.Calendar.VisualStyle = C1.Win.C1Input.VisualStyle.System
        Me.КонечнаяДата.Calendar.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        Me.КонечнаяДата.ErrorInfo.ShowErrorMessage = False
        Me.КонечнаяДата.FormatType = C1.Win.C1Input.FormatTypeEnum.LongDate
        Me.КонечнаяДата.Label = Me.Надпись_КонечнаяДата
        Me.КонечнаяДата.Location = New System.Drawing.Point(661, 219)
        Me.КонечнаяДата.Name = "КонечнаяДата"
        Me.КонечнаяДата.Size = New System.Drawing.Size(66, 20)
        Me.КонечнаяДата.TabIndex = 20
        Me.КонечнаяДата.Tag = Nothing
        Me.КонечнаяДата.VisibleButtons = C1.Win.C1Input.DropDownControlButtonFlags.DropDown
        '
        'Надпись_КонечнаяДата
        '
        Me.Надпись_КонечнаяДата.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_КонечнаяДата.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_КонечнаяДата.Location = New System.Drawing.Point(635, 222)
        Me.Надпись_КонечнаяДата.Margin = New System.Windows.Forms.Padding(0)
        Me.Надпись_КонечнаяДата.Name = "Надпись_КонечнаяДата"
        Me.Надпись_КонечнаяДата.Size = New System.Drawing.Size(23, 13)
        Me.Надпись_КонечнаяДата.TabIndex = 18
        Me.Надпись_КонечнаяДата.Text = "пo"
        '
        'НачальнаяДата
        '
        Me.НачальнаяДата.Calendar.AnnuallyBoldedDates = New Date(-1) {}
        Me.НачальнаяДата.Calendar.BoldedDates = New Date(-1) {}
        Me.НачальнаяДата.Calendar.ClearText = "&Clear"
        Me.НачальнаяДата.Calendar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.НачальнаяДата.Calendar.Margin = New System.Windows.Forms.Padding(0)
        Me.НачальнаяДата.Calendar.MonthlyBoldedDates = New Date(-1) {}
        Me.НачальнаяДата.Calendar.SelectedDate = New Date(2008, 2, 13, 0, 0, 0, 0)
        Me.НачальнаяДата.Calendar.TodayText = "&Today"
        Me.НачальнаяДата.Calendar.VisualStyle = C1.Win.C1Input.VisualStyle.System
        Me.НачальнаяДата.Calendar.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        Me.НачальнаяДата.ErrorInfo.ShowErrorMessage = False
        Me.НачальнаяДата.FormatType = C1.Win.C1Input.FormatTypeEnum.LongDate
        Me.НачальнаяДата.Label = Me.Надпись_НачальнаяДата
        Me.НачальнаяДата.Location = New System.Drawing.Point(566, 219)
        Me.НачальнаяДата.Name = "НачальнаяДата"
        Me.НачальнаяДата.PreValidation.Inherit = CType((((((C1.Win.C1Input.PreValidationInheritFlags.DisplayFormatInverseTest Or C1.Win.C1Input.PreValidationInheritFlags.MismatchBehavior) _
            Or C1.Win.C1Input.PreValidationInheritFlags.PartialMatchAllowed) _
            Or C1.Win.C1Input.PreValidationInheritFlags.TriggerBeginGroup) _
            Or C1.Win.C1Input.PreValidationInheritFlags.TriggerEndGroup) _
            Or C1.Win.C1Input.PreValidationInheritFlags.TriggerLiteral), C1.Win.C1Input.PreValidationInheritFlags)
        Me.НачальнаяДата.Size = New System.Drawing.Size(66, 20)
        Me.НачальнаяДата.TabIndex = 19
        Me.НачальнаяДата.Tag = Nothing
        Me.НачальнаяДата.TrimStart = True
        Me.НачальнаяДата.VisibleButtons = C1.Win.C1Input.DropDownControlButtonFlags.DropDown
        '
        'Надпись_НачальнаяДата
        '
        Me.Надпись_НачальнаяДата.AutoSize = True
        Me.Надпись_НачальнаяДата.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_НачальнаяДата.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_НачальнаяДата.Location = New System.Drawing.Point(415, 222)
        Me.Надпись_НачальнаяДата.Name = "Надпись_НачальнаяДата"
        Me.Надпись_НачальнаяДата.Size = New System.Drawing.Size(154, 13)
        Me.Надпись_НачальнаяДата.TabIndex = 17
        Me.Надпись_НачальнаяДата.Text = "Введите интервал дат с:"
        Me.Надпись_НачальнаяДата.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Время2
        '
        Me.Время2.Calendar.AnnuallyBoldedDates = New Date(-1) {}
        Me.Время2.Calendar.BoldedDates = New Date(-1) {}
        Me.Время2.Calendar.ClearText = "&Clear"
        Me.Время2.Calendar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Время2.Calendar.Margin = New System.Windows.Forms.Padding(0)
        Me.Время2.Calendar.MonthlyBoldedDates = New Date(-1) {}
        Me.Время2.Calendar.SelectedDate = New Date(2008, 2, 13, 0, 0, 0, 0)
        Me.Время2.Calendar.TodayText = "&Today"
        Me.Время2.Calendar.VisualStyle = C1.Win.C1Input.VisualStyle.System
        Me.Время2.Calendar.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        Me.Время2.ErrorInfo.ShowErrorMessage = False
        Me.Время2.FormatType = C1.Win.C1Input.FormatTypeEnum.LongTime
        Me.Время2.Label = Me.Надпись_Время2
        Me.Время2.Location = New System.Drawing.Point(644, 245)
        Me.Время2.Name = "Время2"
        Me.Время2.Size = New System.Drawing.Size(83, 20)
        Me.Время2.TabIndex = 25
        Me.Время2.Tag = Nothing
        Me.Время2.VisibleButtons = C1.Win.C1Input.DropDownControlButtonFlags.None
        '
        'Надпись_Время2
        '
        Me.Надпись_Время2.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_Время2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_Время2.Location = New System.Drawing.Point(622, 248)
        Me.Надпись_Время2.Margin = New System.Windows.Forms.Padding(0)
        Me.Надпись_Время2.Name = "Надпись_Время2"
        Me.Надпись_Время2.Size = New System.Drawing.Size(23, 13)
        Me.Надпись_Время2.TabIndex = 23
        Me.Надпись_Время2.Text = "пo"
        '
        'Время1
        '
        Me.Время1.Calendar.AnnuallyBoldedDates = New Date(-1) {}
        Me.Время1.Calendar.BoldedDates = New Date(-1) {}
        Me.Время1.Calendar.ClearText = "&Clear"
        Me.Время1.Calendar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Время1.Calendar.Margin = New System.Windows.Forms.Padding(0)
        Me.Время1.Calendar.MonthlyBoldedDates = New Date(-1) {}
        Me.Время1.Calendar.SelectedDate = New Date(2008, 2, 13, 0, 0, 0, 0)
        Me.Время1.Calendar.TodayText = "&Today"
        Me.Время1.Calendar.VisualStyle = C1.Win.C1Input.VisualStyle.System
        Me.Время1.Calendar.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        Me.Время1.ErrorInfo.ShowErrorMessage = False
        Me.Время1.FormatType = C1.Win.C1Input.FormatTypeEnum.LongTime
        Me.Время1.Label = Me.Надпись_Время1
        Me.Время1.Location = New System.Drawing.Point(533, 245)
        Me.Время1.Name = "Время1"
        Me.Время1.PreValidation.Inherit = CType((((((C1.Win.C1Input.PreValidationInheritFlags.DisplayFormatInverseTest Or C1.Win.C1Input.PreValidationInheritFlags.MismatchBehavior) _
            Or C1.Win.C1Input.PreValidationInheritFlags.PartialMatchAllowed) _
            Or C1.Win.C1Input.PreValidationInheritFlags.TriggerBeginGroup) _
            Or C1.Win.C1Input.PreValidationInheritFlags.TriggerEndGroup) _
            Or C1.Win.C1Input.PreValidationInheritFlags.TriggerLiteral), C1.Win.C1Input.PreValidationInheritFlags)
        Me.Время1.Size = New System.Drawing.Size(86, 20)
        Me.Время1.TabIndex = 24
        Me.Время1.Tag = Nothing
        Me.Время1.TrimStart = True
        Me.Время1.VisibleButtons = C1.Win.C1Input.DropDownControlButtonFlags.None
        '
        'Надпись_Время1
        '
        Me.Надпись_Время1.AutoSize = True
        Me.Надпись_Время1.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_Время1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_Время1.Location = New System.Drawing.Point(415, 248)
        Me.Надпись_Время1.Name = "Надпись_Время1"
        Me.Надпись_Время1.Size = New System.Drawing.Size(112, 13)
        Me.Надпись_Время1.TabIndex = 22
        Me.Надпись_Время1.Text = "Введите время с:"
        Me.Надпись_Время1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Да_нет
        '
        Me.Да_нет.BackColor = System.Drawing.Color.Transparent
        Me.Да_нет.Controls.Add(Me.Не_важно)
        Me.Да_нет.Controls.Add(Me.Нет)
        Me.Да_нет.Controls.Add(Me.Да)
        Me.Да_нет.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Да_нет.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Да_нет.Location = New System.Drawing.Point(533, 262)
        Me.Да_нет.Name = "Да_нет"
        Me.Да_нет.Size = New System.Drawing.Size(99, 84)
        Me.Да_нет.TabIndex = 26
        Me.Да_нет.TabStop = False
        '
        'Не_важно
        '
        Me.Не_важно.AutoSize = True
        Me.Не_важно.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Не_важно.Location = New System.Drawing.Point(12, 61)
        Me.Не_важно.Name = "Не_важно"
        Me.Не_важно.Size = New System.Drawing.Size(82, 17)
        Me.Не_важно.TabIndex = 2
        Me.Не_важно.Text = "Не важно"
        '
        'Нет
        '
        Me.Нет.AutoSize = True
        Me.Нет.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Нет.Location = New System.Drawing.Point(12, 40)
        Me.Нет.Name = "Нет"
        Me.Нет.Size = New System.Drawing.Size(47, 17)
        Me.Нет.TabIndex = 1
        Me.Нет.Text = "Нет"
        '
        'Да
        '
        Me.Да.AutoSize = True
        Me.Да.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Да.Location = New System.Drawing.Point(12, 19)
        Me.Да.Name = "Да"
        Me.Да.Size = New System.Drawing.Size(42, 17)
        Me.Да.TabIndex = 0
        Me.Да.Text = "Да"
        '
        'Сохраненные_фильтры
        '
        Me.Сохраненные_фильтры.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.Сохраненные_фильтры.AllowSort = False
        Me.Сохраненные_фильтры.AutoDropDown = True
        Me.Сохраненные_фильтры.Caption = ""
        Me.Сохраненные_фильтры.CaptionHeight = 17
        Me.Сохраненные_фильтры.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.Сохраненные_фильтры.ColumnCaptionHeight = 17
        Me.Сохраненные_фильтры.ColumnFooterHeight = 17
        Me.Сохраненные_фильтры.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.Сохраненные_фильтры.ContentHeight = 16
        Me.Сохраненные_фильтры.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.Сохраненные_фильтры.EditorBackColor = System.Drawing.SystemColors.Window
        Me.Сохраненные_фильтры.EditorFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Сохраненные_фильтры.EditorForeColor = System.Drawing.SystemColors.WindowText
        Me.Сохраненные_фильтры.EditorHeight = 16
        Me.Сохраненные_фильтры.Images.Add(CType(resources.GetObject("Сохраненные_фильтры.Images"), System.Drawing.Image))
        Me.Сохраненные_фильтры.ItemHeight = 15
        Me.Сохраненные_фильтры.Location = New System.Drawing.Point(155, 2)
        Me.Сохраненные_фильтры.MatchEntryTimeout = CType(2000, Long)
        Me.Сохраненные_фильтры.MaxDropDownItems = CType(10, Short)
        Me.Сохраненные_фильтры.MaxLength = 32767
        Me.Сохраненные_фильтры.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.Сохраненные_фильтры.Name = "Сохраненные_фильтры"
        Me.Сохраненные_фильтры.RowDivider.Color = System.Drawing.Color.DarkGray
        Me.Сохраненные_фильтры.RowDivider.Style = C1.Win.C1List.LineStyleEnum.None
        Me.Сохраненные_фильтры.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.Сохраненные_фильтры.Size = New System.Drawing.Size(254, 22)
        Me.Сохраненные_фильтры.TabIndex = 27
        Me.Сохраненные_фильтры.PropBag = resources.GetString("Сохраненные_фильтры.PropBag")
        '
        'Надпись_Сохраненные_фильтры
        '
        Me.Надпись_Сохраненные_фильтры.AutoSize = True
        Me.Надпись_Сохраненные_фильтры.BackColor = System.Drawing.Color.Transparent
        Me.Надпись_Сохраненные_фильтры.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Надпись_Сохраненные_фильтры.Location = New System.Drawing.Point(12, 9)
        Me.Надпись_Сохраненные_фильтры.Name = "Надпись_Сохраненные_фильтры"
        Me.Надпись_Сохраненные_фильтры.Size = New System.Drawing.Size(142, 13)
        Me.Надпись_Сохраненные_фильтры.TabIndex = 28
        Me.Надпись_Сохраненные_фильтры.Text = "Сохраненные фильтры"
        '
        'Работа_с_сохраненными_фильтрами
        '
        Me.Работа_с_сохраненными_фильтрами.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Работа_с_сохраненными_фильтрами.Image = My.Resources.Resources.Редактировать_табл22х22
        Me.Работа_с_сохраненными_фильтрами.Location = New System.Drawing.Point(415, 2)
        Me.Работа_с_сохраненными_фильтрами.Name = "Работа_с_сохраненными_фильтрами"
        Me.Работа_с_сохраненными_фильтрами.Size = New System.Drawing.Size(40, 20)
        Me.Работа_с_сохраненными_фильтрами.TabIndex = 32
        Me.Работа_с_сохраненными_фильтрами.UseVisualStyleBackColor = True
        '
        'Запись_фильтра
        '
        Me.Запись_фильтра.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Запись_фильтра.Image = My.Resources.Resources.Записать24
        Me.Запись_фильтра.Location = New System.Drawing.Point(651, 2)
        Me.Запись_фильтра.Name = "Запись_фильтра"
        Me.Запись_фильтра.Size = New System.Drawing.Size(40, 33)
        Me.Запись_фильтра.TabIndex = 31
        Me.Запись_фильтра.Tag = "Запись_фильтра"
        Me.Запись_фильтра.UseVisualStyleBackColor = True
        '
        'Удалить
        '
        Me.Удалить.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Удалить.Image = My.Resources.Resources.Удалить22х22
        Me.Удалить.Location = New System.Drawing.Point(694, 2)
        Me.Удалить.Name = "Удалить"
        Me.Удалить.Size = New System.Drawing.Size(40, 33)
        Me.Удалить.TabIndex = 30
        Me.Удалить.UseVisualStyleBackColor = True
        '
        'Фильтр
        '
        Me.Фильтр.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Фильтр.Image = My.Resources.Resources.Фильтр22х22
        Me.Фильтр.Location = New System.Drawing.Point(605, 2)
        Me.Фильтр.Name = "Фильтр"
        Me.Фильтр.Size = New System.Drawing.Size(40, 33)
        Me.Фильтр.TabIndex = 29
        Me.Фильтр.UseVisualStyleBackColor = True
        '
        'Выход
        '
        Me.Выход.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Выход.Image = My.Resources.Resources.Выход_22х22
        Me.Выход.Location = New System.Drawing.Point(740, 2)
        Me.Выход.Name = "Выход"
        Me.Выход.Size = New System.Drawing.Size(40, 33)
        Me.Выход.TabIndex = 4
        Me.Выход.UseVisualStyleBackColor = False
        '
        'Работа_с_фильтром
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(782, 447)
        Me.Controls.Add(Me.Работа_с_сохраненными_фильтрами)
        Me.Controls.Add(Me.Запись_фильтра)
        Me.Controls.Add(Me.Удалить)
        Me.Controls.Add(Me.Фильтр)
        Me.Controls.Add(Me.Надпись_Сохраненные_фильтры)
        Me.Controls.Add(Me.Сохраненные_фильтры)
        Me.Controls.Add(Me.Да_нет)
        Me.Controls.Add(Me.Время2)
        Me.Controls.Add(Me.Время1)
        Me.Controls.Add(Me.Надпись_Время2)
        Me.Controls.Add(Me.Надпись_Время1)
        Me.Controls.Add(Me.Работа_с_интервалами_дат)
        Me.Controls.Add(Me.КонечнаяДата)
        Me.Controls.Add(Me.НачальнаяДата)
        Me.Controls.Add(Me.Надпись_КонечнаяДата)
        Me.Controls.Add(Me.Надпись_НачальнаяДата)
        Me.Controls.Add(Me.Надпись_по)
        Me.Controls.Add(Me.Значение2)
        Me.Controls.Add(Me.Надпись_Значение_с)
        Me.Controls.Add(Me.Значение1)
        Me.Controls.Add(Me.Снять_выделение)
        Me.Controls.Add(Me.Выделить_все)
        Me.Controls.Add(Me.Надпись_Введите_значение)
        Me.Controls.Add(Me.Значение)
        Me.Controls.Add(Me.Знак)
        Me.Controls.Add(Me.Список)
        Me.Controls.Add(Me.Выход)
        Me.Controls.Add(Me.Дерево)
        Me.DoubleBuffered = True
        Me.KeyPreview = True
        Me.Name = "Работа_с_фильтром"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Фильтр"
        CType(Me.Дерево, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Список, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Знак, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.КонечнаяДата, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.НачальнаяДата, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Время2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Время1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Да_нет.ResumeLayout(False)
        Me.Да_нет.PerformLayout()
        CType(Me.Сохраненные_фильтры, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Дерево As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents Выход As System.Windows.Forms.Button
    Friend WithEvents Список As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents Знак As C1.Win.C1List.C1Combo
    Friend WithEvents Значение As System.Windows.Forms.TextBox
    Friend WithEvents Надпись_Введите_значение As System.Windows.Forms.Label
    Friend WithEvents Выделить_все As System.Windows.Forms.Button
    Friend WithEvents Снять_выделение As System.Windows.Forms.Button
    Friend WithEvents Значение1 As System.Windows.Forms.TextBox
    Friend WithEvents Надпись_Значение_с As System.Windows.Forms.Label
    Friend WithEvents Надпись_по As System.Windows.Forms.Label
    Friend WithEvents Значение2 As System.Windows.Forms.TextBox
    Friend WithEvents Работа_с_интервалами_дат As System.Windows.Forms.Button
    Friend WithEvents КонечнаяДата As C1.Win.C1Input.C1DateEdit
    Friend WithEvents Надпись_КонечнаяДата As System.Windows.Forms.Label
    Friend WithEvents НачальнаяДата As C1.Win.C1Input.C1DateEdit
    Friend WithEvents Надпись_НачальнаяДата As System.Windows.Forms.Label
    Friend WithEvents Время2 As C1.Win.C1Input.C1DateEdit
    Friend WithEvents Надпись_Время2 As System.Windows.Forms.Label
    Friend WithEvents Время1 As C1.Win.C1Input.C1DateEdit
    Friend WithEvents Надпись_Время1 As System.Windows.Forms.Label
    Friend WithEvents Да_нет As System.Windows.Forms.GroupBox
    Friend WithEvents Не_важно As System.Windows.Forms.RadioButton
    Friend WithEvents Нет As System.Windows.Forms.RadioButton
    Friend WithEvents Да As System.Windows.Forms.RadioButton
    Friend WithEvents Сохраненные_фильтры As C1.Win.C1List.C1Combo
    Friend WithEvents Надпись_Сохраненные_фильтры As System.Windows.Forms.Label
    Friend WithEvents Фильтр As System.Windows.Forms.Button
    Friend WithEvents Удалить As System.Windows.Forms.Button
    Friend WithEvents Запись_фильтра As System.Windows.Forms.Button
    Friend WithEvents Работа_с_сохраненными_фильтрами As System.Windows.Forms.Button
End Class
