<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Интервалы_дат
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Интервалы_дат))
        Dim Style62 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style63 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style64 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style65 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style66 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style67 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style68 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style69 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style70 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style71 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style72 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style73 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style74 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style75 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style76 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style77 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style78 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style79 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style80 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style81 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style82 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style83 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style84 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style85 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style86 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style87 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style88 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style89 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style90 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style91 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style92 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style93 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style94 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style95 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style96 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style47 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style48 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style49 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style50 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style51 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style52 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style53 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style54 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style55 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style56 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style57 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style58 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Dim Style59 As C1.Win.C1List.Style = New C1.Win.C1List.Style()
        Me.НачальнаяДата = New System.Windows.Forms.MonthCalendar()
        Me.КонечнаяДата = New System.Windows.Forms.MonthCalendar()
        Me.Выход = New System.Windows.Forms.Button()
        Me.Текущие = New System.Windows.Forms.GroupBox()
        Me.год = New System.Windows.Forms.RadioButton()
        Me.квартал = New System.Windows.Forms.RadioButton()
        Me.месяц = New System.Windows.Forms.RadioButton()
        Me.декада = New System.Windows.Forms.RadioButton()
        Me.неделя = New System.Windows.Forms.RadioButton()
        Me.день = New System.Windows.Forms.RadioButton()
        Me.Предыдущие = New System.Windows.Forms.GroupBox()
        Me.годы = New C1.Win.C1List.C1Combo()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.кварталы = New C1.Win.C1List.C1Combo()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.месяцы = New C1.Win.C1List.C1Combo()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.декады = New C1.Win.C1List.C1Combo()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.недели = New C1.Win.C1List.C1Combo()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.дни = New C1.Win.C1List.C1Combo()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Текущие.SuspendLayout()
        Me.Предыдущие.SuspendLayout()
        CType(Me.годы, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.кварталы, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.месяцы, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.декады, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.недели, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.дни, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'НачальнаяДата
        '
        Me.НачальнаяДата.Location = New System.Drawing.Point(4, 38)
        Me.НачальнаяДата.Name = "НачальнаяДата"
        Me.НачальнаяДата.TabIndex = 0
        '
        'КонечнаяДата
        '
        Me.КонечнаяДата.Location = New System.Drawing.Point(164, 38)
        Me.КонечнаяДата.Name = "КонечнаяДата"
        Me.КонечнаяДата.TabIndex = 1
        '
        'Выход
        '
        Me.Выход.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Выход.Image = My.Resources.Resources.Выход_22х22
        Me.Выход.Location = New System.Drawing.Point(282, 2)
        Me.Выход.Name = "Выход"
        Me.Выход.Size = New System.Drawing.Size(40, 33)
        Me.Выход.TabIndex = 3
        '
        'Текущие
        '
        Me.Текущие.Controls.Add(Me.год)
        Me.Текущие.Controls.Add(Me.квартал)
        Me.Текущие.Controls.Add(Me.месяц)
        Me.Текущие.Controls.Add(Me.декада)
        Me.Текущие.Controls.Add(Me.неделя)
        Me.Текущие.Controls.Add(Me.день)
        Me.Текущие.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Текущие.Location = New System.Drawing.Point(164, 194)
        Me.Текущие.Name = "Текущие"
        Me.Текущие.Size = New System.Drawing.Size(158, 152)
        Me.Текущие.TabIndex = 6
        Me.Текущие.TabStop = False
        Me.Текущие.Text = "Текущие:"
        '
        'год
        '
        Me.год.AutoSize = True
        Me.год.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.год.Location = New System.Drawing.Point(12, 124)
        Me.год.Name = "год"
        Me.год.Size = New System.Drawing.Size(43, 17)
        Me.год.TabIndex = 5
        Me.год.Text = "год"
        '
        'квартал
        '
        Me.квартал.AutoSize = True
        Me.квартал.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.квартал.Location = New System.Drawing.Point(12, 103)
        Me.квартал.Name = "квартал"
        Me.квартал.Size = New System.Drawing.Size(67, 17)
        Me.квартал.TabIndex = 4
        Me.квартал.Text = "квартал"
        '
        'месяц
        '
        Me.месяц.AutoSize = True
        Me.месяц.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.месяц.Location = New System.Drawing.Point(12, 82)
        Me.месяц.Name = "месяц"
        Me.месяц.Size = New System.Drawing.Size(54, 17)
        Me.месяц.TabIndex = 3
        Me.месяц.Text = "месяц"
        '
        'декада
        '
        Me.декада.AutoSize = True
        Me.декада.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.декада.Location = New System.Drawing.Point(12, 61)
        Me.декада.Name = "декада"
        Me.декада.Size = New System.Drawing.Size(63, 17)
        Me.декада.TabIndex = 2
        Me.декада.Text = "декада"
        '
        'неделя
        '
        Me.неделя.AutoSize = True
        Me.неделя.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.неделя.Location = New System.Drawing.Point(12, 40)
        Me.неделя.Name = "неделя"
        Me.неделя.Size = New System.Drawing.Size(62, 17)
        Me.неделя.TabIndex = 1
        Me.неделя.Text = "неделя"
        '
        'день
        '
        Me.день.AutoSize = True
        Me.день.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.день.Location = New System.Drawing.Point(12, 19)
        Me.день.Name = "день"
        Me.день.Size = New System.Drawing.Size(50, 17)
        Me.день.TabIndex = 0
        Me.день.Text = "день"
        '
        'Предыдущие
        '
        Me.Предыдущие.Controls.Add(Me.годы)
        Me.Предыдущие.Controls.Add(Me.Label6)
        Me.Предыдущие.Controls.Add(Me.кварталы)
        Me.Предыдущие.Controls.Add(Me.Label5)
        Me.Предыдущие.Controls.Add(Me.месяцы)
        Me.Предыдущие.Controls.Add(Me.Label4)
        Me.Предыдущие.Controls.Add(Me.декады)
        Me.Предыдущие.Controls.Add(Me.Label3)
        Me.Предыдущие.Controls.Add(Me.недели)
        Me.Предыдущие.Controls.Add(Me.Label2)
        Me.Предыдущие.Controls.Add(Me.дни)
        Me.Предыдущие.Controls.Add(Me.Label1)
        Me.Предыдущие.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Предыдущие.Location = New System.Drawing.Point(4, 194)
        Me.Предыдущие.Name = "Предыдущие"
        Me.Предыдущие.Size = New System.Drawing.Size(158, 152)
        Me.Предыдущие.TabIndex = 7
        Me.Предыдущие.TabStop = False
        Me.Предыдущие.Text = "Предыдущие:"
        '
        'годы
        '
        Me.годы.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.годы.AllowSort = False
        Me.годы.AutoDropDown = True
        Me.годы.Caption = ""
        Me.годы.CaptionHeight = 17
        Me.годы.CaptionStyle = Style62
        Me.годы.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.годы.ColumnCaptionHeight = 17
        Me.годы.ColumnFooterHeight = 17
        Me.годы.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.годы.ContentHeight = 16
        Me.годы.DataMode = C1.Win.C1List.DataModeEnum.AddItem
        Me.годы.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.годы.EditorBackColor = System.Drawing.SystemColors.Window
        Me.годы.EditorFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.годы.EditorForeColor = System.Drawing.SystemColors.WindowText
        Me.годы.EditorHeight = 16
        Me.годы.EvenRowStyle = Style63
        Me.годы.FooterStyle = Style64
        Me.годы.GapHeight = 2
        Me.годы.HeadingStyle = Style65
        Me.годы.HighLightRowStyle = Style66
        Me.годы.Images.Add(CType(resources.GetObject("годы.Images"), System.Drawing.Image))
        Me.годы.ItemHeight = 15
        Me.годы.Location = New System.Drawing.Point(58, 124)
        Me.годы.MatchEntryTimeout = CType(2000, Long)
        Me.годы.MaxDropDownItems = CType(10, Short)
        Me.годы.MaxLength = 32767
        Me.годы.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.годы.Name = "годы"
        Me.годы.OddRowStyle = Style67
        Me.годы.PartialRightColumn = False
        Me.годы.RowDivider.Color = System.Drawing.Color.DarkGray
        Me.годы.RowDivider.Style = C1.Win.C1List.LineStyleEnum.None
        Me.годы.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.годы.SelectedStyle = Style68
        Me.годы.Size = New System.Drawing.Size(94, 22)
        Me.годы.Style = Style69
        Me.годы.TabIndex = 13
        Me.годы.PropBag = resources.GetString("годы.PropBag")
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label6.Location = New System.Drawing.Point(6, 126)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(44, 16)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "годы"
        '
        'кварталы
        '
        Me.кварталы.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.кварталы.AllowSort = False
        Me.кварталы.AutoDropDown = True
        Me.кварталы.Caption = ""
        Me.кварталы.CaptionHeight = 17
        Me.кварталы.CaptionStyle = Style70
        Me.кварталы.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.кварталы.ColumnCaptionHeight = 17
        Me.кварталы.ColumnFooterHeight = 17
        Me.кварталы.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.кварталы.ContentHeight = 16
        Me.кварталы.DataMode = C1.Win.C1List.DataModeEnum.AddItem
        Me.кварталы.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.кварталы.EditorBackColor = System.Drawing.SystemColors.Window
        Me.кварталы.EditorFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.кварталы.EditorForeColor = System.Drawing.SystemColors.WindowText
        Me.кварталы.EditorHeight = 16
        Me.кварталы.EvenRowStyle = Style71
        Me.кварталы.FooterStyle = Style72
        Me.кварталы.GapHeight = 2
        Me.кварталы.HeadingStyle = Style73
        Me.кварталы.HighLightRowStyle = Style74
        Me.кварталы.Images.Add(CType(resources.GetObject("кварталы.Images"), System.Drawing.Image))
        Me.кварталы.ItemHeight = 15
        Me.кварталы.Location = New System.Drawing.Point(58, 102)
        Me.кварталы.MatchEntryTimeout = CType(2000, Long)
        Me.кварталы.MaxDropDownItems = CType(10, Short)
        Me.кварталы.MaxLength = 32767
        Me.кварталы.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.кварталы.Name = "кварталы"
        Me.кварталы.OddRowStyle = Style75
        Me.кварталы.PartialRightColumn = False
        Me.кварталы.RowDivider.Color = System.Drawing.Color.DarkGray
        Me.кварталы.RowDivider.Style = C1.Win.C1List.LineStyleEnum.None
        Me.кварталы.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.кварталы.SelectedStyle = Style76
        Me.кварталы.Size = New System.Drawing.Size(94, 22)
        Me.кварталы.Style = Style77
        Me.кварталы.TabIndex = 11
        Me.кварталы.PropBag = resources.GetString("кварталы.PropBag")
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label5.Location = New System.Drawing.Point(6, 104)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 16)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "кварталы"
        '
        'месяцы
        '
        Me.месяцы.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.месяцы.AllowSort = False
        Me.месяцы.AutoDropDown = True
        Me.месяцы.Caption = ""
        Me.месяцы.CaptionHeight = 17
        Me.месяцы.CaptionStyle = Style78
        Me.месяцы.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.месяцы.ColumnCaptionHeight = 17
        Me.месяцы.ColumnFooterHeight = 17
        Me.месяцы.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.месяцы.ContentHeight = 16
        Me.месяцы.DataMode = C1.Win.C1List.DataModeEnum.AddItem
        Me.месяцы.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.месяцы.EditorBackColor = System.Drawing.SystemColors.Window
        Me.месяцы.EditorFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.месяцы.EditorForeColor = System.Drawing.SystemColors.WindowText
        Me.месяцы.EditorHeight = 16
        Me.месяцы.EvenRowStyle = Style79
        Me.месяцы.FooterStyle = Style80
        Me.месяцы.GapHeight = 2
        Me.месяцы.HeadingStyle = Style81
        Me.месяцы.HighLightRowStyle = Style82
        Me.месяцы.Images.Add(CType(resources.GetObject("месяцы.Images"), System.Drawing.Image))
        Me.месяцы.ItemHeight = 15
        Me.месяцы.Location = New System.Drawing.Point(58, 80)
        Me.месяцы.MatchEntryTimeout = CType(2000, Long)
        Me.месяцы.MaxDropDownItems = CType(10, Short)
        Me.месяцы.MaxLength = 32767
        Me.месяцы.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.месяцы.Name = "месяцы"
        Me.месяцы.OddRowStyle = Style83
        Me.месяцы.PartialRightColumn = False
        Me.месяцы.RowDivider.Color = System.Drawing.Color.DarkGray
        Me.месяцы.RowDivider.Style = C1.Win.C1List.LineStyleEnum.None
        Me.месяцы.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.месяцы.SelectedStyle = Style84
        Me.месяцы.Size = New System.Drawing.Size(94, 22)
        Me.месяцы.Style = Style85
        Me.месяцы.TabIndex = 9
        Me.месяцы.PropBag = resources.GetString("месяцы.PropBag")
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label4.Location = New System.Drawing.Point(6, 82)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(44, 16)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "месяцы"
        '
        'декады
        '
        Me.декады.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.декады.AllowSort = False
        Me.декады.AutoDropDown = True
        Me.декады.Caption = ""
        Me.декады.CaptionHeight = 17
        Me.декады.CaptionStyle = Style86
        Me.декады.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.декады.ColumnCaptionHeight = 17
        Me.декады.ColumnFooterHeight = 17
        Me.декады.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.декады.ContentHeight = 16
        Me.декады.DataMode = C1.Win.C1List.DataModeEnum.AddItem
        Me.декады.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.декады.EditorBackColor = System.Drawing.SystemColors.Window
        Me.декады.EditorFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.декады.EditorForeColor = System.Drawing.SystemColors.WindowText
        Me.декады.EditorHeight = 16
        Me.декады.EvenRowStyle = Style87
        Me.декады.FooterStyle = Style88
        Me.декады.GapHeight = 2
        Me.декады.HeadingStyle = Style89
        Me.декады.HighLightRowStyle = Style90
        Me.декады.Images.Add(CType(resources.GetObject("декады.Images"), System.Drawing.Image))
        Me.декады.ItemHeight = 15
        Me.декады.Location = New System.Drawing.Point(58, 58)
        Me.декады.MatchEntryTimeout = CType(2000, Long)
        Me.декады.MaxDropDownItems = CType(10, Short)
        Me.декады.MaxLength = 32767
        Me.декады.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.декады.Name = "декады"
        Me.декады.OddRowStyle = Style91
        Me.декады.PartialRightColumn = False
        Me.декады.RowDivider.Color = System.Drawing.Color.DarkGray
        Me.декады.RowDivider.Style = C1.Win.C1List.LineStyleEnum.None
        Me.декады.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.декады.SelectedStyle = Style92
        Me.декады.Size = New System.Drawing.Size(94, 22)
        Me.декады.Style = Style93
        Me.декады.TabIndex = 7
        Me.декады.PropBag = resources.GetString("декады.PropBag")
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label3.Location = New System.Drawing.Point(6, 61)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(52, 17)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "декады"
        '
        'недели
        '
        Me.недели.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.недели.AllowSort = False
        Me.недели.AutoDropDown = True
        Me.недели.Caption = ""
        Me.недели.CaptionHeight = 17
        Me.недели.CaptionStyle = Style94
        Me.недели.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.недели.ColumnCaptionHeight = 17
        Me.недели.ColumnFooterHeight = 17
        Me.недели.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.недели.ContentHeight = 16
        Me.недели.DataMode = C1.Win.C1List.DataModeEnum.AddItem
        Me.недели.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.недели.EditorBackColor = System.Drawing.SystemColors.Window
        Me.недели.EditorFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.недели.EditorForeColor = System.Drawing.SystemColors.WindowText
        Me.недели.EditorHeight = 16
        Me.недели.EvenRowStyle = Style95
        Me.недели.FooterStyle = Style96
        Me.недели.GapHeight = 2
        Me.недели.HeadingStyle = Style47
        Me.недели.HighLightRowStyle = Style48
        Me.недели.Images.Add(CType(resources.GetObject("недели.Images"), System.Drawing.Image))
        Me.недели.ItemHeight = 15
        Me.недели.Location = New System.Drawing.Point(58, 36)
        Me.недели.MatchEntryTimeout = CType(2000, Long)
        Me.недели.MaxDropDownItems = CType(10, Short)
        Me.недели.MaxLength = 32767
        Me.недели.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.недели.Name = "недели"
        Me.недели.OddRowStyle = Style49
        Me.недели.PartialRightColumn = False
        Me.недели.RowDivider.Color = System.Drawing.Color.DarkGray
        Me.недели.RowDivider.Style = C1.Win.C1List.LineStyleEnum.None
        Me.недели.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.недели.SelectedStyle = Style50
        Me.недели.Size = New System.Drawing.Size(94, 22)
        Me.недели.Style = Style51
        Me.недели.TabIndex = 5
        Me.недели.PropBag = resources.GetString("недели.PropBag")
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label2.Location = New System.Drawing.Point(6, 38)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(46, 18)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "недели"
        '
        'дни
        '
        Me.дни.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.дни.AllowSort = False
        Me.дни.AutoDropDown = True
        Me.дни.Caption = ""
        Me.дни.CaptionHeight = 17
        Me.дни.CaptionStyle = Style52
        Me.дни.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.дни.ColumnCaptionHeight = 17
        Me.дни.ColumnFooterHeight = 17
        Me.дни.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.дни.ContentHeight = 16
        Me.дни.DataMode = C1.Win.C1List.DataModeEnum.AddItem
        Me.дни.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.дни.EditorBackColor = System.Drawing.SystemColors.Window
        Me.дни.EditorFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.дни.EditorForeColor = System.Drawing.SystemColors.WindowText
        Me.дни.EditorHeight = 16
        Me.дни.EvenRowStyle = Style53
        Me.дни.FooterStyle = Style54
        Me.дни.GapHeight = 2
        Me.дни.HeadingStyle = Style55
        Me.дни.HighLightRowStyle = Style56
        Me.дни.Images.Add(CType(resources.GetObject("дни.Images"), System.Drawing.Image))
        Me.дни.ItemHeight = 15
        Me.дни.Location = New System.Drawing.Point(58, 14)
        Me.дни.MatchEntryTimeout = CType(2000, Long)
        Me.дни.MaxDropDownItems = CType(10, Short)
        Me.дни.MaxLength = 32767
        Me.дни.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.дни.Name = "дни"
        Me.дни.OddRowStyle = Style57
        Me.дни.PartialRightColumn = False
        Me.дни.RowDivider.Color = System.Drawing.Color.DarkGray
        Me.дни.RowDivider.Style = C1.Win.C1List.LineStyleEnum.None
        Me.дни.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.дни.SelectedStyle = Style58
        Me.дни.Size = New System.Drawing.Size(94, 22)
        Me.дни.Style = Style59
        Me.дни.TabIndex = 3
        Me.дни.PropBag = resources.GetString("дни.PropBag")
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label1.Location = New System.Drawing.Point(6, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "дни"
        '
        'Интервалы_дат
        '
        Me.AcceptButton = Me.Выход
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(326, 351)
        Me.ControlBox = False
        Me.Controls.Add(Me.Предыдущие)
        Me.Controls.Add(Me.Текущие)
        Me.Controls.Add(Me.Выход)
        Me.Controls.Add(Me.КонечнаяДата)
        Me.Controls.Add(Me.НачальнаяДата)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Интервалы_дат"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Текущие.ResumeLayout(False)
        Me.Текущие.PerformLayout()
        Me.Предыдущие.ResumeLayout(False)
        CType(Me.годы, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.кварталы, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.месяцы, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.декады, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.недели, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.дни, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents НачальнаяДата As System.Windows.Forms.MonthCalendar
    Friend WithEvents КонечнаяДата As System.Windows.Forms.MonthCalendar
    Friend WithEvents Выход As System.Windows.Forms.Button
    Friend WithEvents Текущие As System.Windows.Forms.GroupBox
    Friend WithEvents день As System.Windows.Forms.RadioButton
    Friend WithEvents неделя As System.Windows.Forms.RadioButton
    Friend WithEvents год As System.Windows.Forms.RadioButton
    Friend WithEvents квартал As System.Windows.Forms.RadioButton
    Friend WithEvents месяц As System.Windows.Forms.RadioButton
    Friend WithEvents декада As System.Windows.Forms.RadioButton
    Friend WithEvents Предыдущие As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents дни As C1.Win.C1List.C1Combo
    Friend WithEvents недели As C1.Win.C1List.C1Combo
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents декады As C1.Win.C1List.C1Combo
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents годы As C1.Win.C1List.C1Combo
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents кварталы As C1.Win.C1List.C1Combo
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents месяцы As C1.Win.C1List.C1Combo
    Friend WithEvents Label4 As System.Windows.Forms.Label

End Class
