Imports C1.Win.C1List 'перечисления из Grid'а

''' <summary>
''' Dialog that edits a date range held in two controls of a calling form or tab page; every change
''' is written straight into those controls.
''' </summary>
Public Class Интервалы_дат
    Dim p As Point 'р - точка на форме.
    Dim Parent_Form As Form 'Форма-родитель.
    Dim Parent_Page As TabPage 'Страница-родитель.
    Dim ctrl As Control 'Контрол, на котором оказался указатель мыши.
    Dim curs As Cursor 'Курсор мыши (Windows.Forms.Cursor).
    'Контролы-родители.
    Dim Parent_НачальнаяДата As Control 'Родительский контрол начальной даты.
    Dim Parent_КонечнаяДата As Control 'Родительский контрол конечной даты.

    Private Sub Интервалы_дат_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Подгружаем начальную и конечную даты.
        Dim Исходная_конечная As String = Parent_КонечнаяДата.Text 'Конечная дата до загрузки начальной.
        If Parent_НачальнаяДата.Text <> String.Empty Then НачальнаяДата.SetDate(Parent_НачальнаяДата.Text)
        ' SetDate raises DateChanged, so loading writes both dates back to the caller in this
        ' dialog's format and applies the start-before-end rule. The start is loaded first and
        ' compared with the end calendar's default selection.
        If Исходная_конечная <> String.Empty Then КонечнаяДата.SetDate(Исходная_конечная)
        'Делаем фоны группбоксов прозрачными.
        Текущие.BackColor = Color.Transparent
        Предыдущие.BackColor = Color.Transparent
    End Sub
    ''' <summary>
    ''' The form also gets MouseLeave when the pointer moves onto one of its own controls or onto the
    ''' dropped list of one of its combos. It stays open while a combo of Предыдущие is dropped down,
    ''' or if the handle from Главный.Дескриптор_окна_под_курсором matches a direct child in
    ''' Me.Controls; otherwise it closes.
    ''' </summary>
    Private Sub Интервалы_дат_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        'Если курсор выходит за любой контрол, то проверяем, не сделали ли мы этого случайно (или специально).
        'Если, нет - закрываем.
        'Проверяем - открыт ли выпадающий список (только combo-контролы).
        For Each ctrl In Предыдущие.Controls
            If TypeOf ctrl Is C1Combo AndAlso CType(ctrl, C1Combo).DroppedDown Then Exit Sub
        Next
        Dim h As Integer = Главный.Дескриптор_окна_под_курсором()
        For Each ctrl In Me.Controls
            If h = ctrl.Handle Then Exit Sub
        Next
        Me.Close()
    End Sub
    Private Sub Интервалы_дат_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        If Главный.Градиент_в_форме(Me, e) = 0 Then Exit Sub
    End Sub

    Public Sub New(ByVal f As Form)
        ' Этот вызов является обязательным для конструктора форм Windows Forms.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Parent_Form = f 'Принимаем в качестве аргумента форму-родитель.
        'Коллекция контролов формы-родителя.
        Parent_НачальнаяДата = Parent_Form.Controls.Item("НачальнаяДата") 'Начальная дата.
        Parent_КонечнаяДата = Parent_Form.Controls.Item("КонечнаяДата") 'Конечная дата.

        'Позиционируем форму.
        p = Parent_Form.PointToScreen(Parent_НачальнаяДата.Location) 'Левый верхний угол родителя относительно экрана.
        ' Places the dialog just under the caller's start-date field.
        p.Y += Parent_НачальнаяДата.Height
        Dim r As Rectangle = Screen.FromPoint(p).WorkingArea 'Screen.FromPoint(p).WorkingArea возвращает объект Rectangle, соответствующий рабочей зоне экрана.
        ' Pulls the dialog left or up when its right or bottom edge would pass the work area's
        ' right or bottom edge.
        If p.X + Me.Width > r.Right Then p.X = r.Right - Me.Width 'Предотвращаем рисование формы за краем экрана.
        If p.Y + Me.Height > r.Bottom Then p.Y = r.Bottom - Me.Height
        ' Location takes effect because the designer sets StartPosition to Manual.
        Me.Location = p
        ' Puts the mouse pointer 100 pixels into the dialog, inside its 326 by 351 client area,
        ' because the dialog closes on MouseLeave.
        p.X += 100
        p.Y += 100
        Cursor.Position = p

        НачальнаяДата.ShowToday = False
        НачальнаяДата.ShowTodayCircle = False
        КонечнаяДата.ShowToday = True
        КонечнаяДата.ShowTodayCircle = True

    End Sub
    ''' <summary>
    ''' Same as the Form overload, for date fields placed directly on a tab page.
    ''' </summary>
    Public Sub New(ByVal f As TabPage)
        ' Этот вызов является обязательным для конструктора форм Windows Forms.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Parent_Page = f 'Принимаем в качестве аргумента форму-родитель.
        'Коллекция контролов формы-родителя.
        Parent_НачальнаяДата = Parent_Page.Controls.Item("НачальнаяДата") 'Начальная дата.
        Parent_КонечнаяДата = Parent_Page.Controls.Item("КонечнаяДата") 'Конечная дата.

        'Позиционируем форму.
        p = Parent_Page.PointToScreen(Parent_НачальнаяДата.Location) 'Левый верхний угол родителя относительно экрана.
        p.Y += Parent_НачальнаяДата.Height
        Dim r As Rectangle = Screen.FromPoint(p).WorkingArea 'Screen.FromPoint(p).WorkingArea возвращает объект Rectangle, соответствующий рабочей зоне экрана.
        If p.X + Me.Width > r.Right Then p.X = r.Right - Me.Width 'Предотвращаем рисование формы за краем экрана.
        If p.Y + Me.Height > r.Bottom Then p.Y = r.Bottom - Me.Height
        Me.Location = p
        p.X += 100
        p.Y += 100
        Cursor.Position = p

        НачальнаяДата.ShowToday = False
        НачальнаяДата.ShowTodayCircle = False
        КонечнаяДата.ShowToday = True
        КонечнаяДата.ShowTodayCircle = True

    End Sub

    ''' <summary>
    ''' Enter also closes, since this button is the AcceptButton. The chosen dates are already in
    ''' the caller's fields.
    ''' </summary>
    Private Sub Выход_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Выход.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Changes go to the caller's field at once, so closing needs no save step. An end moved before
    ''' the start pulls the start along. That SetDate raises the other handler, which finds the
    ''' dates equal and stops.
    ''' </summary>
    Private Sub КонечнаяДата_DateChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles КонечнаяДата.DateChanged
        Parent_КонечнаяДата.Text = КонечнаяДата.SelectionStart
        If НачальнаяДата.SelectionStart > КонечнаяДата.SelectionStart Then НачальнаяДата.SetDate(КонечнаяДата.SelectionStart)
    End Sub

    ''' <summary>
    ''' The start never stays after the end. Setting the start first in the handlers below is
    ''' harmless: a temporary push of the end is overwritten next.
    ''' </summary>
    Private Sub НачальнаяДата_DateChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles НачальнаяДата.DateChanged
        Parent_НачальнаяДата.Text = НачальнаяДата.SelectionStart
        If НачальнаяДата.SelectionStart > КонечнаяДата.SelectionStart Then КонечнаяДата.SetDate(НачальнаяДата.SelectionStart)
    End Sub

    ''' <summary>
    ''' CheckedChanged fires on both check and uncheck, so only the checked button acts. Clicking a
    ''' button that is already checked raises nothing and does not reapply its period.
    ''' </summary>
    Private Sub день_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles день.CheckedChanged
        'Устанавливаем начальную и конечную даты для КОНКРЕТНОГО ТЕКУЩЕГО дня.
        Dim t As Date = Now.Date 'Снимаем показания времени.
        If день.Checked = True Then 'Пришли часы.Их показания - в переменную!
            НачальнаяДата.SetDate(t)
            КонечнаяДата.SetDate(t)
        End If
    End Sub
    Private Sub неделя_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles неделя.CheckedChanged
        'Устанавливаем начальную и конечную даты для ТЕКУЩЕЙ недели.
        'КонечнаяДата всегда соотвествует воскресенью! Начиная с понедельника, первый день недели.
        Dim t As Date = Now.Date 'Снимаем показания времени.
        If неделя.Checked = True Then 'неделя может включать в себя предыдущий месяц.
            ' DayOfWeek counts Sunday as 0, so adding 6 Mod 7 gives days since Monday. Wednesday
            ' (3) goes 2 days back and Sunday (0) goes 6, so Sunday stays in the week that began
            ' on Monday.
            t = t.AddDays(-1 * ((t.DayOfWeek + 6) Mod 7))
            НачальнаяДата.SetDate(t)
            t = t.AddDays(6) 'получаем последний день.
            КонечнаяДата.SetDate(t)
        End If
    End Sub
    Private Sub декада_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles декада.CheckedChanged
        'Устанавливаем начальную и конечную даты для ТЕКУЩЕЙ декады.
        Dim t As Date = Now.Date 'Снимаем показания времени.
        If декада.Checked = True Then
            ' Moves back to day 1, 11 or 21 of the month; Math.Min caps the index at 2 so days 21
            ' to 31 all fall in the third decade. Example: day 15 gives 14 - 10 = 4 days back, day
            ' 11; day 31 gives 30 - 20 = 10 back, day 21.
            t = t.AddDays(-1 * (t.Day - 1 - 10 * Math.Min((t.Day - 1) \ 10, 2)))
            НачальнаяДата.SetDate(t)
            ' Only the third decade varies in length, so it ends on the last day of the month: 21
            ' February plus one month is 21 March, minus 21 days is 28 or 29 February.
            If t.Day = 21 Then
                t = t.AddMonths(1)
                t = t.AddDays(-1 * t.Day)
            Else
                t = t.AddDays(9)
            End If 'получаем последний день.
            КонечнаяДата.SetDate(t)
        End If
    End Sub
    Private Sub месяц_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles месяц.CheckedChanged
        'Устанавливаем начальную и конечную даты для ТЕКУЩЕГО месяца.
        Dim t As Date = Now.Date 'Снимаем показания времени.
        If месяц.Checked = True Then
            ' The current month runs from day 1 to today, not to its last day. Quarter and year do
            ' the same, while week and decade end on their last day.
            t = t.AddDays(-1 * (t.Day - 1))
            НачальнаяДата.SetDate(t)
            КонечнаяДата.SetDate(Now.Date)
        End If
    End Sub
    Private Sub квартал_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles квартал.CheckedChanged
        'определеяем первую и последнюю даты квартала.
        Dim t As Date = Now.Date 'Снимаем показания времени.
        If квартал.Checked = True Then
            ' Goes back 0, 1 or 2 months to the quarter's first month: May gives (5 - 1) Mod 3 =
            ' 1, so April. AddMonths may clamp the day (31 May to 30 April), and the next line
            ' then moves to day 1.
            t = t.AddMonths(-1 * ((t.Month - 1) Mod 3))
            t = t.AddDays(-1 * (t.Day - 1))
            НачальнаяДата.SetDate(t)
            КонечнаяДата.SetDate(Now.Date)
        End If
    End Sub
    Private Sub год_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles год.CheckedChanged
        'Получаем первый и последний дни текущего года.
        Dim t As Date = Now.Date 'Снимаем показания времени.
        If год.Checked = True Then ' Если "год". то определяем первую... '... и последнюю дату.
            НачальнаяДата.SetDate(t.AddDays(-1 * (t.DayOfYear - 1)))
            КонечнаяДата.SetDate(t)
        End If
    End Sub

    ''' <summary>
    ''' Filled on the first opening only, with the ten days before that day, yesterday first; today
    ''' is not listed. Later openings keep the same entries.
    ''' </summary>
    Private Sub дни_BeforeOpen(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles дни.BeforeOpen
        'Наполняем дни ВСЕГДА!
        If дни.ListCount = 0 Then 'Только первый раз!
            Dim t As Date = Now.Date 'Значение сегодняшней даты.
            With дни
                .ColumnHeaders = False 'Стиль.
                .AutoSize = True 'Подгонка по ширине.
                .DropdownPosition = DropdownPositionEnum.AutoAlign
                For i As Integer = 1 To 10
                    t = t.AddDays(-1)
                    .AddItem(t.ToShortDateString)
                Next
            End With
        End If
    End Sub
    Private Sub дни_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles дни.TextChanged
        'Перемещаем выделение в календарике на выбранный день.
        НачальнаяДата.SetDate(CDate(дни.Text))
        КонечнаяДата.SetDate(CDate(дни.Text))
    End Sub
    Private Sub недели_BeforeOpen(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles недели.BeforeOpen
        With недели
            If .ListCount = 0 Then 'Только первый раз!
                .ColumnHeaders = False 'Стиль.
                .AddItemCols = 3 'Количество столбцов.
                .AutoSize = False 'Подгонка по ширине.
                .DropdownPosition = DropdownPositionEnum.AutoAlign
                .Splits(0) _
                .DisplayColumns(0).Width = 60
                .Splits(0) _
                .DisplayColumns(1).Width = 50
                .Splits(0) _
                .DisplayColumns(2).Width = 50
                .DropDownWidth = 165
                Dim t As Date = Now.Date 'Значение сегодняшней даты.
                Dim start_date As Date 'Начальная дата назнапании.
                Dim end_date As Date 'Конечная дата  назнапании.
                ' Aligns to this week's Monday. The loop subtracts 7 before adding, so item 1 is
                ' last week and the current week is never listed.
                t = t.AddDays(-1 * ((t.DayOfWeek + 6) Mod 7))
                For i As Integer = 1 To 10
                    t = t.AddDays(-7)
                    start_date = t
                    end_date = t.AddDays(6)
                    ' AddItem splits on the separator set in the designer, ChrW(59), into three
                    ' columns. A label containing that character would shift the dates out of
                    ' columns 1 and 2, which the TextChanged handler reads.
                    .AddItem(i.ToString + " неделя;" + start_date.ToShortDateString + ";" + end_date.ToShortDateString)
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' Reads the start and end dates from columns 1 and 2 of the chosen row. They were written with
    ''' ToShortDateString and CDate parses them back, both in the current culture.
    ''' </summary>
    Private Sub недели_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles недели.TextChanged
        'Перемещаем выделение в календарике на выбранную неделю и ее размер.
        НачальнаяДата.SetDate(CDate(недели.Columns(1).Value))
        КонечнаяДата.SetDate(CDate(недели.Columns(2).Value))
    End Sub
    Private Sub декады_BeforeOpen(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles декады.BeforeOpen
        With декады
            If .ListCount = 0 Then 'Только первый раз!
                .ColumnHeaders = False 'Стиль.
                .AddItemCols = 3 'Количество столбцов.
                .AutoSize = False 'Подгонка по ширине.
                .DropdownPosition = DropdownPositionEnum.AutoAlign
                .Splits(0) _
                .DisplayColumns(0).Width = 60
                .Splits(0) _
                .DisplayColumns(1).Width = 50
                .Splits(0) _
                .DisplayColumns(2).Width = 50
                .DropDownWidth = 165

                Dim t As Date = Now.Date 'Значение сегодняшней даты.
                Dim start_date As Date 'Начальная дата назнапании.
                Dim end_date As Date 'Конечная дата  назнапании.
                t = t.AddDays(-1 * (t.Day - 1 - 10 * Math.Min((t.Day - 1) \ 10, 2))) 'Первая дата текущей декады.
                For i = 1 To 10
                    t = t.AddDays(-1) 'Сдвигаем начало декады на предыдущую декаду.
                    ' One day before the current decade start lies inside the previous decade, and
                    ' the same formula snaps it to that decade's first day. Example: 1 March goes
                    ' to 28 February, then to 21 February.
                    t = t.AddDays(-1 * (t.Day - 1 - 10 * Math.Min((t.Day - 1) \ 10, 2)))

                    start_date = t
                    If t.Day = 21 Then 'Если третья декада.
                        end_date = t.AddMonths(1)
                        end_date = end_date.AddDays(-1 * (end_date.Day)) 'Последний день месяца.
                    Else
                        end_date = t.AddDays(9)
                    End If
                    .AddItem(i.ToString + " декада;" + start_date.ToShortDateString + ";" + end_date.ToShortDateString)
                Next
            End If
        End With
    End Sub
    Private Sub декады_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles декады.TextChanged
        'Перемещаем выделение в календарике на выбранную декаду и ее размер.
        НачальнаяДата.SetDate(CDate(декады.Columns(1).Value))
        КонечнаяДата.SetDate(CDate(декады.Columns(2).Value))
    End Sub

    Private Sub месяцы_BeforeOpen(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles месяцы.BeforeOpen
        With месяцы
            If .ListCount = 0 Then 'Только первый раз!
                .ColumnHeaders = False 'Стиль.
                .AddItemCols = 3 'Количество столбцов.
                .AutoSize = False 'Подгонка по ширине.
                .DropdownPosition = DropdownPositionEnum.AutoAlign
                .Splits(0) _
                .DisplayColumns(0).Width = 90
                .Splits(0) _
                .DisplayColumns(1).Width = 50
                .Splits(0) _
                .DisplayColumns(2).Width = 50
                .DropDownWidth = 195
                .MaxDropDownItems = 12

                Dim t As Date = Now.Date 'Значение сегодняшней даты.
                Dim start_date As Date 'Начальная дата назнапании.
                Dim end_date As Date 'Конечная дата  назнапании.
                t = t.AddDays(-1 * (t.Day - 1)) 'Первая дата текущего месяца.
                ' Twelve previous months, the current month excluded.
                For i = 1 To 12
                    t = t.AddMonths(-1) 'Сдвигаем начало месяца на предыдущий месяц.
                    start_date = t
                    end_date = t.AddMonths(1)
                    ' The first of the next month minus its day number (1) is the last day of this
                    ' month, e.g. 1 March back to 28 or 29 February.
                    end_date = end_date.AddDays(-1 * (end_date.Day)) 'Последний день месяца.
                    .AddItem(Format(start_date, "MMMM - yyyy") + ";" + start_date.ToShortDateString + ";" + end_date.ToShortDateString)
                Next
            End If
        End With
    End Sub
    Private Sub месяцы_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles месяцы.TextChanged
        'Перемещаем выделение в календарике на выбранный месяц и его размер.
        НачальнаяДата.SetDate(CDate(месяцы.Columns(1).Value))
        КонечнаяДата.SetDate(CDate(месяцы.Columns(2).Value))
    End Sub

    Private Sub кварталы_BeforeOpen(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles кварталы.BeforeOpen
        With кварталы
            If .ListCount = 0 Then 'Только первый раз!
                .ColumnHeaders = False 'Стиль.
                .AddItemCols = 3 'Количество столбцов.
                .AutoSize = False 'Подгонка по ширине.
                .DropdownPosition = DropdownPositionEnum.AutoAlign
                .Splits(0) _
                .DisplayColumns(0).Width = 100
                .Splits(0) _
                .DisplayColumns(1).Width = 50
                .Splits(0) _
                .DisplayColumns(2).Width = 50
                .DropDownWidth = 205
                .MaxDropDownItems = 8

                Dim t As Date = Now.Date 'Значение сегодняшней даты.
                Dim start_date As Date 'Начальная дата назнапании.
                Dim end_date As Date 'Конечная дата  назнапании.
                t = t.AddMonths(-1 * ((t.Month - 1) Mod 3))
                t = t.AddDays(-1 * (t.Day - 1))
                ' Eight previous quarters, the current quarter excluded.
                For i = 1 To 8
                    t = t.AddMonths(-3) 'Сдвигаем начало квартала на предыдущий квартал.
                    start_date = t
                    end_date = t.AddMonths(3)
                    end_date = end_date.AddDays(-1 * (end_date.Day)) 'Последний день квартала.
                    ' The end month is always 3, 6, 9 or 12, so dividing by 3 gives a whole
                    ' quarter number from 1 to 4.
                    .AddItem(CStr(end_date.Month / 3) + " квартал - " + start_date.Year.ToString + ";" + start_date.ToShortDateString + ";" + end_date.ToShortDateString)
                Next

            End If
        End With
    End Sub
    Private Sub кварталы_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles кварталы.TextChanged
        'Перемещаем выделение в календарике на выбранный квартал и его размер.
        НачальнаяДата.SetDate(CDate(кварталы.Columns(1).Value))
        КонечнаяДата.SetDate(CDate(кварталы.Columns(2).Value))
    End Sub

    Private Sub годы_BeforeOpen(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles годы.BeforeOpen
        With годы
            If .ListCount = 0 Then 'Только первый раз!
                .ColumnHeaders = False 'Стиль.
                .AddItemCols = 3 'Количество столбцов.
                .AutoSize = False 'Подгонка по ширине.
                .DropdownPosition = DropdownPositionEnum.AutoAlign
                .Splits(0) _
                .DisplayColumns(0).Width = 40
                .Splits(0) _
                .DisplayColumns(1).Width = 50
                .Splits(0) _
                .DisplayColumns(2).Width = 50
                .DropDownWidth = 145
                .MaxDropDownItems = 4

                Dim t As Date = Now.Date 'Значение сегодняшней даты.
                Dim start_date As Date 'Начальная дата назнапании.
                Dim end_date As Date 'Конечная дата  назнапании.
                'Первая дата текущего года.
                t = t.AddDays(-1 * (t.DayOfYear - 1))
                ' Four previous years, the current year excluded.
                For i = 1 To 4
                    t = t.AddYears(-1)
                    start_date = t
                    end_date = t.AddYears(1)
                    ' 1 January of the next year minus one day is 31 December.
                    end_date = end_date.AddDays(-1 * (end_date.Day)) 'Последний день года.
                    .AddItem(start_date.Year.ToString + ";" + start_date.ToShortDateString + ";" + end_date.ToShortDateString)
                Next
            End If
        End With
    End Sub
    Private Sub годы_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles годы.TextChanged
        'Перемещаем выделение в календарике на выбранные года и их размер.
        НачальнаяДата.SetDate(CDate(годы.Columns(1).Value))
        КонечнаяДата.SetDate(CDate(годы.Columns(2).Value))
    End Sub
End Class
