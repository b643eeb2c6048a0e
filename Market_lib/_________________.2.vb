''' <summary>
''' Builds the filter of another form, held as conditions stored under a session code (spid). A tree
''' on the left lists the kinds of analytic with their analytics, topped by a "Текущий фильтр"
''' branch that Дерево_по_текущему_фильтру rebuilds from the stored conditions. A right-hand panel
''' shows the editor for the current analytic's field kind. Picking a tree row fills that editor
''' from the stored value while Не_обновлять is set; editing then writes the analytic's conditions
''' through Запись_Аналитики and rebuilds the branch. The saved-filter combo loads a named, default
''' or last filter into the session, and CodFilter reports the chosen named filter after closing.
''' </summary>
Public Class Работа_с_фильтром
    Private cnn As New SqlClient.SqlConnection
    ''' <summary>
    ''' Scratch text for the SQL built by Init_Сохраненные_фильтры, Init_Список and Requery_Дерево;
    ''' each of them overwrites it before use.
    ''' </summary>
    Dim strSQL As String
    ''' <summary>
    ''' Copied from myfilter.spid on Load, so the caller must set myfilter before showing the form;
    ''' every read and write of conditions here goes under this code.
    ''' </summary>
    Dim spid As Integer  'Код процесса
    ''' <summary>
    ''' Taken from Главный.Form_spid of this window's handle on Load. It is the session code of the
    ''' nested form opened by Фильтр_Click, and ФильтрУдаление is called with it on Disposed and
    ''' each time a list or text analytic is shown.
    ''' </summary>
    Dim spid_for_2_filter As Integer  'Код процесса для 2-ого фильтра
    Dim ret As Integer
    Dim cnt_root As Integer  'Количество файловых узлов для перевода грида на новую строку
    ''' <summary>
    ''' Аналитика names the analytic whose editor the panel shows, with empty meaning none.
    ''' Set_Список_RowSource compares it with the current row to decide whether to rebuild the
    ''' panel, and during the first tree build it holds a marker that makes Select_Аналитика do
    ''' nothing.
    ''' </summary>
    Dim Аналитика, Вид_аналитики As String
    ''' <summary>
    ''' While True, the change and validation handlers write nothing, so filling editors from stored
    ''' values, from a dialog or from a saved-filter selection does not write them back; each fill
    ''' sets it and clears it afterwards.
    ''' </summary>
    Dim Не_обновлять As Boolean
    ''' <summary>
    ''' Set when the sign пусто (__) or не пусто (##) is picked, so that Запись_Аналитики stores a
    ''' text condition even with empty text; only the Контекст branch of Запись_Аналитики clears it.
    ''' </summary>
    Dim isEmptyOrNoEmptyChoosed As Boolean

    'Дерево
    Const Дерево_Наименование = 0
    ''' <summary>
    ''' Column indexes of the tree grid. Init_Дерево makes 8 columns and hides all but column 0,
    ''' which shows the name and carries the tree lines. The hidden ones hold the row type
    ''' (cur_fltr, root, anlt, fltr, elmt), kind, analytic, field kind, analytic code, sign and
    ''' element code.
    ''' </summary>
    Const Дерево_Тип = 1
    Const Дерево_Вид_аналитики = 2
    Const Дерево_Аналитика = 3
    Const Дерево_Вид_поля = 4
    Const Дерево_Код_аналитики = 5
    Const Дерево_Знак = 6
    ''' <summary>
    ''' Sign and element code are filled only for elmt rows, by Requery_Дерево; Init_Список reads
    ''' them to reselect the stored list rows.
    ''' </summary>
    Const Дерево_Код = 7


    ''' <summary>
    ''' Filled by the caller before the form loads: the form whose analytics and saved filters are
    ''' offered, the saved-filter name to show first, and the session code.
    ''' </summary>
    Public Structure struct_filter
        Dim Наименование_формы As String
        Dim Сохраненный_фильтр As String
        Dim spid As Integer
    End Structure
    Public myfilter As struct_filter
    ''' <summary>
    ''' On input, a saved-filter code that Load uses when myfilter names no filter. After closing,
    ''' it holds the code of the chosen named filter, or 0 for последний, по умолчанию, a name not
    ''' found or a failed lookup.
    ''' </summary>
    Public CodFilter As Integer
    ''' <summary>
    ''' Passed unchanged to the saved-filter management dialog.
    ''' </summary>
    Public ShowOptionDefaultFilter As Boolean

    ''' <summary>
    ''' Height of the two buttons under the list; the list's height leaves exactly this much room at
    ''' the bottom of the form.
    ''' </summary>
    Const Выделить_все_Height = 10
    ''' <summary>
    ''' The two built-in entries of the saved-filter list are handled by their text alone:
    ''' SetupCodFilter gives 0 for them, and Сохраненные_фильтры_Requery and Запись_фильтра_Click
    ''' treat them apart from named filters.
    ''' </summary>
    Const LastFilter = "последний"
    Const DefaultFilter = "по умолчанию"

    '----------------------------------------------------------------------------------------------------------
    Private Sub Работа_с_фильтром_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' CodFilter is set while the form closes, so the caller can read it after ShowDialog
        ' returns.
        SetupCodFilter()
    End Sub

    ''' <summary>
    ''' Looks up the code of the selected saved filter by its name and this form's name in
    ''' Фильтр_в_формах. CodFilter stays 0 for the built-in entries, for a name without a row and
    ''' for any database error, which the empty Catch absorbs.
    ''' </summary>
    Private Sub SetupCodFilter()
        CodFilter = 0
        With Сохраненные_фильтры
            If .Text = LastFilter OrElse .Text = DefaultFilter Then
                CodFilter = 0
                Return
            End If
        End With

        Try
            Using cmd = Главный.cnn.CreateCommand
                cmd.CommandText = "SELECT [Код фильтра в форме] FROM Фильтр_в_формах WHERE [Наименование фильтра]=@Наименование_фильтра AND [Наименование формы] =@Наименование_формы"
                cmd.Parameters.AddWithValue("@Наименование_фильтра", Сохраненные_фильтры.Text)
                cmd.Parameters.AddWithValue("@Наименование_формы", myfilter.Наименование_формы)
                ' SingleRow: with several rows of the same name, only the first one returned is
                ' read.
                Using rdr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                    If rdr.Read Then
                        CodFilter = rdr("Код фильтра в форме")
                    End If
                End Using
            End Using
        Catch
        End Try


    End Sub

    '----------------------------------------------------------------------------------------------------------
    Private Sub Работа_с_фильтром_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview is set, so Delete reaches this even while a text or date box has focus; there it
        ' edits the text.
        Select Case e.KeyCode
            Case Keys.Delete
                If TypeOf ActiveControl Is TextBoxBase Then Exit Sub
                ' What is deleted follows the tree's current row, whichever non-text control has
                ' the focus.
                Delete_filter()
        End Select
    End Sub

    '----------------------------------------------------------------------------------------------------------
    Private Sub ФильтрСоздатьЕслиНеСуществует()
        ' Runs the stored procedure of that name for spid on the shared connection; Load calls it
        ' before anything reads or writes the session's conditions.
        Using cmd = Главный.cnn.CreateCommand
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "Фильтр_создать_если_не_существует"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#Region "Сохраненные_фильтры"
    ''' <summary>
    ''' Fills the saved-filter combo from RS_Список_сохраненных_фильтров for this form. The form
    ''' name is put inside single quotes with each quote doubled. The bound DataTable is read again
    ''' by FindSavedFilterName and, by list index, by Сохраненные_фильтры_Requery.
    ''' </summary>
    Public Sub Init_Сохраненные_фильтры()
        strSQL = "exec RS_Список_сохраненных_фильтров " & "'" & Replace(myfilter.Наименование_формы, "'", "''") & "'"  'Заполнение Сохраненные_фильтры
        With Сохраненные_фильтры
            .ClearItems()
            Главный.Заполнить_DataSource(.DataSource, strSQL)
            .ColumnHeaders = False
            .ColumnFooters = False
            .ExtendRightColumn = True
            .LimitToList = True
            ' Selected entries keep the normal colours.
            .SelectedStyle.BackColor = .Style.BackColor
            .SelectedStyle.ForeColor = .Style.ForeColor
        End With
    End Sub

    ''' <summary>
    ''' Selects the entry that FindString returns for the text; when none is found, the selection
    ''' stays as it was. A new selection changes the text, which loads that filter through
    ''' Сохраненные_фильтры_TextChanged unless Не_обновлять is set.
    ''' </summary>
    Public Sub Установить_Сохраненные_фильтры(ByVal s As String)
        Dim p As Integer
        With Сохраненные_фильтры
            p = .FindString(s)
            If p >= 0 Then
                .SelectedIndex = p
            End If
        End With
    End Sub
#End Region

#Region "Знак"
    ''' <summary>
    ''' Sets the sign combo up as two columns, a zero-width code column and the shown text, fed by
    ''' AddItem strings split at ";". For example "**;содержит" gives code ** and text содержит. The
    ''' code is read through Columns(0).Value by Запись_Аналитики and Знак_TextChanged, and looked
    ''' up by Установить_Знак.
    ''' </summary>
    Public Sub Init_Знак()
        With Знак
            .ColumnHeaders = False
            .ColumnFooters = False
            .AddItemCols = 2
            .Col = 0
            .ColumnWidth = 0
            .Columns(0).Caption = "Знак"
            .Columns(1).Caption = "Текст"
            .DisplayMember = "Текст"
            .ValueMember = "Текст"
            .DropdownPosition = C1.Win.C1List.DropdownPositionEnum.Default
            .AddItemSeparator = ";"
            .ExtendRightColumn = True
            .ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
            .LimitToList = True
            .AutoCompletion = True
            .SuperBack = True
            .SelectedStyle.BackColor = .Style.BackColor
            .SelectedStyle.ForeColor = .Style.ForeColor
        End With
    End Sub
#End Region

    '----------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal f As Form, ByVal cn As SqlClient.SqlConnection, ByVal sp As Integer)
        Главный.cnn = cn
        Главный.spid = sp
        CodFilter = 0
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Load and Disposed are attached here rather than with Handles. Load reads myfilter, so
        ' fields the caller sets between construction and ShowDialog take effect.
        AddHandler Me.Disposed, AddressOf Работа_с_фильтром_Disposed
        AddHandler Me.Load, AddressOf Работа_с_фильтром_Load
    End Sub

    ''' <summary>
    ''' Leaves Главный's connection and session code as they are; Фильтр_Click builds the nested
    ''' form this way and sets its session code through myfilter.
    ''' </summary>
    Public Sub New(ByVal f As Form)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.Disposed, AddressOf Работа_с_фильтром_Disposed
        AddHandler Me.Load, AddressOf Работа_с_фильтром_Load
    End Sub

    ''' <summary>
    ''' Takes the session code from myfilter and gives the nested filter ("По партиям товара") its own
    ''' code made from this window's handle. Then fills the saved-filter list (showing the filter the
    ''' caller names, else the one of CodFilter, else "последний", which leaves the session's
    ''' conditions as they are), the sign list and the tree: one root per kind of analytic with the
    ''' analytics this form offers under it, collapsed, and the current-filter branch above them.
    ''' </summary>
    Private Sub Работа_с_фильтром_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The session code is kept in the form from here on; later changes to myfilter.spid are
        ' not seen.
        spid = myfilter.spid
        spid_for_2_filter = Главный.Form_spid(Me.Handle.ToInt32)
        ФильтрСоздатьЕслиНеСуществует()
        Не_обновлять = True
        ' The column layout of the list was kept in the designer's resources; the name column is shown.
        Сохраненные_фильтры.DisplayMember = "Наименование"
        ' The list must be filled before a name can be selected in it. Не_обновлять, set above,
        ' stops that selection from loading the filter into the session, so the conditions stay as
        ' the caller left them.
        Init_Сохраненные_фильтры()
        Dim filterName As String = myfilter.Сохраненный_фильтр
        ' Example: myfilter names no filter and CodFilter is 12, so the name of the row with code
        ' 12 is shown. With no such row, or with CodFilter 0, последний is shown.
        If String.IsNullOrEmpty(filterName) AndAlso CodFilter > 0 Then filterName = FindSavedFilterName(CodFilter)
        Установить_Сохраненные_фильтры(If(String.IsNullOrEmpty(filterName), LastFilter, filterName))
        Init_Знак()
        ' Init_Дерево clears every row, so the tree is built from scratch below.
        Init_Дерево()
        Спрятать_все_поля()
        Обновить_Положение_Контролов()

        Аналитика = "Первая прорисовка дерева"
        ' Roots are gathered and collapsed only once all analytics are added, so the tree opens
        ' showing just the kinds of analytic.
        Dim roots As New Collections.Generic.List(Of C1.Win.C1FlexGrid.Node)
        Using cmd = Главный.cnn.CreateCommand
            ' Ordered by analytic code, so the roots come in the order of each kind's lowest-coded
            ' analytic, and the analytics under a root come by code.
            cmd.CommandText = "SELECT a.[Вид аналитики], a.Аналитика, a.[Вид поля], a.[Код аналитики] FROM Аналитики a INNER JOIN [Аналитики в формах] f ON f.[Код аналитики] = a.[Код аналитики] WHERE f.[Наименование формы] = @Наименование_формы ORDER BY a.[Код аналитики]"
            ' A form name of Nothing is sent as an empty string, so the parameter always carries a
            ' value.
            cmd.Parameters.AddWithValue("@Наименование_формы", If(myfilter.Наименование_формы, String.Empty))
            With Дерево
                ' With Redraw off, AfterRowColChange and BeforeCollapse also return at once, so
                ' building rows does not rebuild the panel or change images.
                .Redraw = False
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ' Looks for a row whose name equals the kind, ignoring case. A match that
                        ' is not of type root, such as an analytic spelled like the kind, does not
                        ' count, and a new root is added.
                        Dim idx As Integer = .FindRow(CStr(dr("Вид аналитики")), 0, 0, False, True, False)
                        If idx < 0 OrElse .Item(idx, Дерево_Тип) <> "root" Then
                            ' Roots are appended at the bottom; their hidden cells are blanked and
                            ' their code set to 0, which Запись_Аналитики treats as "nothing to
                            ' write".
                            idx = Add_to_Дерево("root", String.Empty, dr("Вид аналитики"))
                            .Item(idx, Дерево_Тип) = "root"
                            .Item(idx, Дерево_Вид_аналитики) = String.Empty
                            .Item(idx, Дерево_Аналитика) = String.Empty
                            .Item(idx, Дерево_Вид_поля) = String.Empty
                            .Item(idx, Дерево_Код_аналитики) = 0
                            roots.Add(.Rows(idx).Node)
                        End If
                        ' The analytic becomes the last child of the first row, from the top,
                        ' whose name equals its kind.
                        idx = Add_to_Дерево("anlt", dr("Вид аналитики"), dr("Аналитика"))
                        ' -1 when no such parent row exists; the record is then skipped.
                        If idx < 0 Then Continue While
                        .Item(idx, Дерево_Тип) = "anlt"
                        .Item(idx, Дерево_Вид_аналитики) = dr("Вид аналитики")
                        .Item(idx, Дерево_Аналитика) = dr("Аналитика")
                        .Item(idx, Дерево_Вид_поля) = dr("Вид поля")
                        .Item(idx, Дерево_Код_аналитики) = dr("Код аналитики")
                    End While
                End Using
                For Each node As C1.Win.C1FlexGrid.Node In roots
                    node.Collapsed = True
                Next
                .Redraw = True
            End With
        End Using
        ' Adds the current-filter branch at row 0. Аналитика still holds the marker, so the
        ' Select_Аналитика call inside it leaves the row styles alone.
        Requery_Дерево()
        Аналитика = String.Empty
        Не_обновлять = False
    End Sub

    ''' <summary>
    ''' The nested filter's conditions are kept under a code made from this window's handle, so they
    ''' go with the window. The session's own conditions (spid) stay: the caller reads them.
    ''' </summary>
    Private Sub Работа_с_фильтром_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Nothing is removed when the code was never set, or when the shared connection is gone or
        ' not open, for example when the caller has already closed it. Errors during removal are
        ' ignored.
        If spid_for_2_filter = 0 OrElse Главный.cnn Is Nothing OrElse Главный.cnn.State <> ConnectionState.Open Then Exit Sub
        Try
            Главный.ФильтрУдаление(spid_for_2_filter)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Closing checks only the fields on show: Mono validates every child of a closing form, also the
    ''' hidden editors of the other kinds of field, whose Validating handlers refuse their empty text.
    ''' </summary>
    Public Overrides Function ValidateChildren() As Boolean
        ' The two flags add up: a child is validated only if it is both visible and selectable.
        Return ValidateChildren(ValidationConstraints.Visible Or ValidationConstraints.Selectable)
    End Function

    ''' <summary>
    ''' Loads the chosen saved filter into the session (spid): "по умолчанию" the user's default filter
    ''' of this form (without one, no conditions), "последний" keeps the conditions as they are, any
    ''' other name the filter stored under its code. The tree is rebuilt and the right-hand panel
    ''' cleared.
    ''' </summary>
    Public Sub Сохраненные_фильтры_Requery()
        With Сохраненные_фильтры
            ' With no entry selected, nothing is loaded and the panel and tree keep their state.
            If .SelectedIndex < 0 Then Exit Sub
            Using cmd = Главный.cnn.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@spid", spid)
                Select Case .Text
                    ' последний leaves CommandText empty, so no command runs and the session keeps
                    ' its conditions; the tree is still rebuilt below.
                    Case LastFilter
                    Case DefaultFilter
                        cmd.CommandText = "Фильтр_по_умолчанию"
                        cmd.Parameters.AddWithValue("@Наименование_формы", myfilter.Наименование_формы)
                    Case Else
                        cmd.CommandText = "Фильтр_восстановление_по_коду_фильтра"
                        ' The list index is used as a row index of the bound DataTable; this
                        ' relies on the list showing the table's rows in their order.
                        cmd.Parameters.AddWithValue("@Код_фильтра_в_форме", CInt(CType(.DataSource, DataTable).Rows(.SelectedIndex)("Код фильтра в форме")))
                End Select
                If Not String.IsNullOrEmpty(cmd.CommandText) Then cmd.ExecuteNonQuery()
            End Using
        End With
        Спрятать_все_поля()
        Аналитика = String.Empty
        ' Because Аналитика was cleared, the next row change counts as a new analytic and rebuilds
        ' the editors from the conditions just loaded.
        Requery_Дерево()
        ' The cursor leaves the row whose panel was hidden, so that a click on that row shows it again.
        Дерево.Redraw = False
        Дерево.Row = 0
        Дерево.Redraw = True
    End Sub

    ''' <summary>
    ''' Writes what the right-hand panel shows as the conditions of the current analytic (the tree's
    ''' current row) for spid, replacing the ones stored, and rebuilds the tree. A yes/no field stores
    ''' Да, Нет or Частично (Не важно: nothing, for Отложен its text); text its sign and text (empty text only with
    ''' пусто/не пусто); a number its sign and value(s); dates and times the interval; a list or text
    ''' field one row per selected list row, with the sign.
    ''' </summary>
    Public Sub Запись_Аналитики()
        ' Nothing is written while editors are being filled or when no analytic is shown.
        If Не_обновлять OrElse String.IsNullOrEmpty(Аналитика) Then Exit Sub
        Dim p As Integer = Дерево.Row
        If p < 0 Then Exit Sub
        Dim code_анал As Integer = CInt(Дерево.Item(p, Дерево_Код_аналитики))
        ' Root and current-filter rows carry code 0, so choosing them never writes.
        If code_анал = 0 Then Exit Sub
        ' The sign code comes from the combo's hidden column. It is "=" when nothing is selected
        ' there, as for the yes/no, date and time kinds, whose combo stays hidden.
        Dim sign As String = If(Знак.SelectedIndex >= 0, CStr(Знак.Columns(0).Value), "=")

        Select Case Дерево.Item(p, Дерево_Вид_поля)
            ' Example: Отгружен with the third button checked stores Частично. Оплачен with no
            ' button checked stores nothing after the removal, so the analytic leaves the filter.
            Case "Бит"
                Главный.ФильтрУдаление(spid, code_анал)
                If Да.Checked Then
                    Главный.ФильтрДобавление(spid, code_анал, "Да")
                ElseIf Нет.Checked Then
                    Главный.ФильтрДобавление(spid, code_анал, "Нет")
                ElseIf Не_важно.Checked AndAlso (Не_важно.Text = "Частично" OrElse Аналитика = "Отложен") Then
                    Главный.ФильтрДобавление(spid, code_анал, Не_важно.Text)
                End If
            Case "Контекст"
                Главный.ФильтрУдаление(spid, code_анал)
                Dim s As String = Значение.Text.Trim
                ' Example: the sign пусто with empty text stores an empty value. The sign содержит
                ' with empty text stores nothing, so the analytic drops out of the filter.
                If s <> String.Empty OrElse isEmptyOrNoEmptyChoosed Then Главный.ФильтрДобавление(spid, code_анал, s, sign)
                isEmptyOrNoEmptyChoosed = False
            ' Dates go out as dd.MM.yyyy strings under the interval sign [].
            Case "Дата"
                ' Both dates must parse before the old condition is removed, so a half-typed
                ' interval keeps the stored one.
                If Not (IsDate(НачальнаяДата.Text) AndAlso IsDate(КонечнаяДата.Text)) Then Exit Sub
                Главный.ФильтрУдаление(spid, code_анал)
                Главный.ФильтрДобавление(spid, code_анал, "[]", Format(CDate(НачальнаяДата.Text), "dd.MM.yyyy"), Format(CDate(КонечнаяДата.Text), "dd.MM.yyyy"))
            ' Times follow the same rule as dates and go out as HH:mm:ss on a 24-hour clock; for
            ' example 9:05 pm becomes 21:05:00.
            Case "Время"
                If Not (IsDate(Время1.Text) AndAlso IsDate(Время2.Text)) Then Exit Sub
                Главный.ФильтрУдаление(spid, code_анал)
                Главный.ФильтрДобавление(spid, code_анал, "[]", Format(CDate(Время1.Text), "HH:mm:ss"), Format(CDate(Время2.Text), "HH:mm:ss"))
            Case "Число"
                ' The second value is needed only with the interval sign. Example: sign > with 5
                ' stores > 5; sign [] with 1 and 10 stores both values; sign [] with an empty
                ' second box writes nothing and keeps the old condition.
                If Not IsNumeric(Значение1.Text) OrElse (sign = "[]" AndAlso Not IsNumeric(Значение2.Text)) Then Exit Sub
                Главный.ФильтрУдаление(spid, code_анал)
                Главный.ФильтрДобавление(spid, code_анал, sign, Значение1.Text, If(sign = "[]", Значение2.Text, Nothing))
            ' One condition per selected list row, each carrying the sign. With no row selected,
            ' the removal leaves the analytic out of the filter.
            Case "Список", "Текст"
                Главный.ФильтрУдаление(spid, code_анал)
                With Список
                    ' Rows from Rows.Fixed onward are data. Column 0 is sent as an integer code
                    ' for Список and as text for Текст.
                    For i As Integer = .Rows.Fixed To .Rows.Count - 1
                        If Not .Rows(i).Selected Then Continue For
                        If Дерево.Item(p, Дерево_Вид_поля) = "Список" Then
                            Главный.ФильтрДобавление(spid, code_анал, CInt(.Item(i, 0)), sign)
                        Else
                            Главный.ФильтрДобавление(spid, code_анал, CStr(.Item(i, 0)), sign)
                        End If
                    Next
                End With
            ' Field kinds not listed write nothing and leave the tree as it is.
            Case Else
                Exit Sub
        End Select
        Requery_Дерево()
    End Sub

#Region "Дерево"
    ''' <summary>
    ''' Resets the tree grid to no rows and 8 columns, with only the name column shown and tree
    ''' lines drawn in column 0. The focus and highlight styles are made to look like normal;
    ''' AfterRowColChange recolours focus per row type. My_Select is the style Select_Аналитика and
    ''' Requery_Дерево put on rows of the shown analytic.
    ''' </summary>
    Public Sub Init_Дерево()
        With Дерево
            .Redraw = False
            .Rows.Count = 0
            .Cols.Count = 8
            .Cols.Fixed = 0
            ' With no fixed rows, row 0 is data; the current-filter branch is inserted there and
            ' Requery_Дерево looks for it there.
            .Rows.Fixed = 0
            .Cols(1).Visible = False
            .Cols(2).Visible = False
            .Cols(3).Visible = False
            .Cols(4).Visible = False
            .Cols(5).Visible = False
            .Cols(6).Visible = False
            .Cols(7).Visible = False
            .ExtendLastCol = True
            .AllowEditing = False
            .FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.Raised
            .Tree.Column = 0
            .Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.Complete
            .Tree.LineColor = Color.Black

            .BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.XpThemes
            .Styles.Normal.BackColor = Color.WhiteSmoke  'Цвет фона обычного стиля
            .Styles.Normal.ForeColor = Color.Black
            .Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None 'Вид границы
            .Styles.Normal.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter  'Выравнивание текста обычного
            ' Focus matches normal here; AfterRowColChange switches it to green for analytic,
            ' filter and element rows.
            .Styles.Focus.BackColor = .Styles.Normal.BackColor  'Цвет фона стиля фокуса 
            .Styles.Focus.ForeColor = .Styles.Normal.ForeColor
            .Styles.Focus.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None 'Вид границы
            .Styles.EmptyArea.BackColor = .Styles.Normal.BackColor  ' Цвета фона для пустого пространства
            .Styles.EmptyArea.Border.Color = .Styles.Normal.BackColor
            .Styles.Highlight.Clear(C1.Win.C1FlexGrid.StyleElementFlags.All)
            .Styles.Highlight.BackColor = .Styles.Normal.BackColor 'Цвет фона выделения
            .Styles.Highlight.ForeColor = .Styles.Normal.ForeColor
            .Styles.Highlight.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
            Dim cs As C1.Win.C1FlexGrid.CellStyle = .Styles.Add("My_Select", .Styles.Normal)
            cs.BackColor = Color.FromArgb(35, 110, 100)
            cs.ForeColor = Color.White
            .Redraw = True
        End With
    End Sub

    ''' <summary>
    ''' Adds one tree row of the given type and returns its row index, or -1 when the type is
    ''' unknown or the parent is not found. cur_fltr is inserted at row 0 and root appended at the
    ''' end, both at level 0. anlt, fltr and elmt become the last child of the first row, from the
    ''' top, whose name equals Родитель, ignoring case. Only the name and image are set; callers
    ''' fill the hidden columns.
    ''' </summary>
    Public Function Add_to_Дерево(ByVal Тип As String, ByVal Родитель As String, ByVal Наименование As String) As Integer
        Dim p As Integer = -1
        Dim node As C1.Win.C1FlexGrid.Node
        Dim rw As C1.Win.C1FlexGrid.Row

        With Дерево
            Select Case Тип
                Case "cur_fltr"
                    ' Inserting at 0 moves every existing row down by one.
                    .AddItem(Наименование, 0)
                    p = 0
                    rw = .Rows(p)
                    rw.IsNode = True
                    node = rw.Node
                    With node
                        .Level = 0
                        .Image = My.Resources.Дерево_16_red_open
                    End With
                Case "root"
                    .AddItem(Наименование)
                    p = .Rows.Count - 1
                    rw = .Rows(p)
                    rw.IsNode = True
                    node = rw.Node
                    With node
                        .Level = 0
                        .Image = My.Resources.Дерево_16_yel_close
                    End With
                    cnt_root += 1
                Case "anlt"
                    ' The search starts at row 0 and wraps, so the parent is looked up by name
                    ' across the whole tree; the first match wins when names repeat.
                    p = .FindRow(Родитель, 0, 0, False, True, True)
                    If p >= 0 Then
                        rw = .Rows(p)
                        node = rw.Node
                        ' AddNode returns the new node. Its row index is read back from it because
                        ' the row lands after the parent's last descendant, not right after the
                        ' parent.
                        node = node.AddNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild, Наименование)
                        With node
                            p = .Row.Index
                            .Image = My.Resources.Дерево_16_yel_close
                        End With
                    End If
                Case "fltr"
                    p = .FindRow(Родитель, 0, 0, False, True, True)
                    If p >= 0 Then
                        rw = .Rows(p)
                        node = rw.Node
                        node = node.AddNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild, Наименование)
                        With node
                            p = .Row.Index
                            .Image = My.Resources.Дерево_16_red_open
                        End With
                    End If
                Case "elmt"
                    p = .FindRow(Родитель, 0, 0, False, True, True)
                    If p >= 0 Then
                        rw = .Rows(p)
                        node = rw.Node
                        node = node.AddNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild, Наименование)
                        With node
                            p = .Row.Index
                            .Image = My.Resources.Фильтр_16_cyan
                        End With
                    End If
            End Select
        End With
        Return p
    End Function

#End Region

    Private Sub Работа_с_фильтром_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    End Sub

    ''' <summary>
    ''' Places every control by hand on each resize. The tree takes the left half below the
    ''' saved-filter row, and the buttons line up leftward from Выход at the right edge. The editors
    ''' of all field kinds share one line below the sign combo, so only one set can be shown at a
    ''' time. Example: a client width of 800 gives a tree 399 wide and the sign combo starting at
    ''' 401.
    ''' </summary>
    Private Sub Обновить_Положение_Контролов()
        With Надпись_Сохраненные_фильтры
            .Top = 4
            .Left = 0
        End With
        With Сохраненные_фильтры
            .Top = 2
            .Left = Надпись_Сохраненные_фильтры.Left + Надпись_Сохраненные_фильтры.Width
            ' Width / 2 is floating-point and is rounded when assigned. Example: client width 800
            ' and a label 100 wide give a combo 800/2 − 1 − 100 = 299 wide.
            .Width = Me.ClientSize.Width / 2 - 1 - .Left
        End With
        With Работа_с_сохраненными_фильтрами
            .Top = Сохраненные_фильтры.Top
            .Left = Сохраненные_фильтры.Left + Сохраненные_фильтры.Width + 2
        End With
        With Выход
            .Top = 2
            ' Выход sits flush at the right edge; Удалить, Запись_фильтра and Фильтр each sit at
            ' the left of the previous one.
            .Left = Me.ClientSize.Width - .Width
        End With
        With Удалить
            .Top = Выход.Top
            .Left = Выход.Left - .Width
        End With
        With Запись_фильтра
            .Top = Удалить.Top
            .Left = Удалить.Left - .Width
        End With
        With Фильтр
            .Top = Запись_фильтра.Top
            .Left = Запись_фильтра.Left - .Width
        End With
        With Дерево
            .Top = Сохраненные_фильтры.Top + Сохраненные_фильтры.Height + 1
            .Left = 0
            .Width = Me.ClientSize.Width / 2 - 1
            .Height = Me.ClientSize.Height - .Top
        End With
        With Знак
            .Top = Выход.Top + Выход.Height + 2
            .Left = Дерево.Left + Дерево.Width + 2
            .Width = Фильтр.Left - .Left - 2
        End With
        With Список
            .Top = Знак.Top + Знак.Height + 2
            ' The list's height leaves Выделить_все_Height at the bottom for the two buttons, each
            ' half the list's width.
            .Height = Me.ClientSize.Height - .Top - Выделить_все_Height
            .Left = Знак.Left
            .Width = Выход.Left + Выход.Width - .Left
        End With
        With Выделить_все
            .Height = Выделить_все_Height
            .Top = Список.Top + Список.Height
            .Width = Список.Width / 2
            .Left = Список.Left
        End With
        With Снять_выделение
            .Height = Выделить_все_Height
            .Top = Выделить_все.Top
            .Width = Выделить_все.Width
            .Left = Выделить_все.Left + Выделить_все.Width
        End With
        With Надпись_Введите_значение
            .Top = Знак.Top + Знак.Height + 20
            .Left = Знак.Left
            .Width = Список.Width
        End With
        With Значение
            .Top = Надпись_Введите_значение.Top + Надпись_Введите_значение.Height + 2
            .Left = Знак.Left
            .Width = Список.Width
        End With
        With Надпись_Значение_с
            .Left = Знак.Left
            .Top = Значение.Top
        End With
        With Значение1
            .Left = Надпись_Значение_с.Left + Надпись_Значение_с.Width
            .Top = Значение.Top
        End With
        With Надпись_по
            .Left = Значение1.Left + Значение1.Width
            .Top = Значение.Top
        End With
        With Значение2
            .Left = Надпись_по.Left + Надпись_по.Width
            .Top = Значение.Top
        End With
        With Надпись_НачальнаяДата
            .Left = Знак.Left
            .Top = Значение.Top
        End With
        With НачальнаяДата
            .Left = Надпись_НачальнаяДата.Left + Надпись_НачальнаяДата.Width
            .Top = Значение.Top
        End With
        With Надпись_КонечнаяДата
            .Left = НачальнаяДата.Left + НачальнаяДата.Width
            .Top = Значение.Top
        End With
        With КонечнаяДата
            .Left = Надпись_КонечнаяДата.Left + Надпись_КонечнаяДата.Width
            .Top = Значение.Top
        End With
        With Работа_с_интервалами_дат
            .Left = КонечнаяДата.Left + КонечнаяДата.Width
            .Top = Значение.Top
        End With
        With Надпись_Время1
            .Left = Знак.Left
            .Top = Значение.Top
        End With
        With Время1
            .Left = Надпись_Время1.Left + Надпись_Время1.Width
            .Top = Значение.Top
        End With
        With Надпись_Время2
            .Left = Время1.Left + Время1.Width
            .Top = Значение.Top
        End With
        With Время2
            .Left = Надпись_Время2.Left + Надпись_Время2.Width
            .Top = Значение.Top
        End With
        With Да_нет
            .Left = (Выход.Left - Дерево.Left + Дерево.Width) / 2 - .Width / 2
            .Top = Значение.Top
        End With
    End Sub

    ''' <summary>
    ''' Rebuilds the panel whenever the current cell changes with Redraw on, whether the user moves
    ''' it or code sets Row. Changes made while Redraw is off are ignored, which keeps tree building
    ''' and Select_Аналитика from re-entering here.
    ''' </summary>
    Private Sub Дерево_AfterRowColChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles Дерево.AfterRowColChange
        With Дерево
            If Not .Redraw Then Exit Sub
            Dim i As Integer
            i = .Row
            If i < 0 Then Exit Sub
            Dim Тип = .Item(i, Дерево_Тип)
            ' Header rows keep the normal look when current; analytic, filter and element rows
            ' show the same green as My_Select.
            If Тип = "root" OrElse Тип = "cur_fltr" Then
                .Styles.Focus.BackColor = .Styles.Normal.BackColor
                .Styles.Focus.ForeColor = .Styles.Normal.ForeColor
            Else
                .Styles.Focus.BackColor = Color.FromArgb(35, 110, 100)
                .Styles.Focus.ForeColor = Color.White
            End If
            ' Errors while building the panel, from the database or from converting stored values,
            ' are shown in a message box instead of leaving the grid event.
            Try
                Set_Список_RowSource()
            Catch ex As Exception
                MessageBox.Show(Me, String.Format("Ошибка" & vbCrLf & "{0}", ex.Message), String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' The caption joins name, type, kind and analytic of the current row with "-". For
            ' example, a root named Товар gives "Товар-root--".
            Me.Text = .Item(i, Дерево_Наименование) + "-" + .Item(i, Дерево_Тип) + "-" + .Item(i, Дерево_Вид_аналитики).ToString + "-" + .Item(i, Дерево_Аналитика).ToString
        End With
    End Sub

    ''' <summary>
    ''' Runs before the state flips, so a node still expanded gets the closed image and a collapsed
    ''' one gets the open image. Yellow marks roots and analytics, red marks the filter branches,
    ''' and elmt rows keep their image. The type is read from column 1, Дерево_Тип.
    ''' </summary>
    Private Sub Дерево_BeforeCollapse(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles Дерево.BeforeCollapse
        With Дерево
            If Not .Redraw Then Exit Sub
            Dim N As C1.Win.C1FlexGrid.Node = .Rows(e.Row).Node
            Dim Тип As String = .Rows(e.Row).Item(1)
            If N.Collapsed = False Then
                Select Case Тип
                    Case "root", "anlt"
                        N.Image = My.Resources.Дерево_16_yel_close
                    Case "cur_fltr", "fltr"
                        N.Image = My.Resources.Дерево_16_red_close
                End Select
            Else
                Select Case Тип
                    Case "root", "anlt"
                        N.Image = My.Resources.Дерево_16_yel_open
                    Case "cur_fltr", "fltr"
                        N.Image = My.Resources.Дерево_16_red_open
                End Select
            End If
        End With
    End Sub

    ''' <summary>
    ''' Only root rows expand or collapse on a double click; other rows are left to the tree's own
    ''' handling.
    ''' </summary>
    Private Sub Дерево_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Дерево.DoubleClick
        With Дерево
            Dim rw As C1.Win.C1FlexGrid.Row = .Rows(.Row)
            If Not rw.IsNode Then Exit Sub
            If .Item(.Row, Дерево_Тип) <> "root" Then Exit Sub

            Dim node As C1.Win.C1FlexGrid.Node = rw.Node
            node.Collapsed = Not node.Collapsed
        End With
    End Sub

    Private Sub Работа_с_фильтром_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Обновить_Положение_Контролов()
    End Sub

    ''' <summary>
    ''' Closing raises FormClosing, which sets CodFilter for the caller.
    ''' </summary>
    Private Sub Выход_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Выход.Click
        Close()
    End Sub

#Region "Список"
    ''' <summary>
    ''' Builds the right-hand panel for the tree's current row. If the row's analytic is the one
    ''' already shown, only a Контекст editor gets the focus back. Otherwise all editors are hidden,
    ''' Аналитика and Вид_аналитики are taken from the row, and the editors of its field kind are
    ''' shown. They are filled under Не_обновлять from the value ФильтрАналитикаПолучитьЗначения
    ''' returns for spid. Finally the tree marking moves through Select_Аналитика.
    ''' </summary>
    Sub Set_Список_RowSource()
        With Дерево
            Dim p As Integer
            p = .Row
            ' Analytic names are compared, not rows, so an anlt row and a fltr row of the same
            ' analytic count as the same, and the panel is not rebuilt between them.
            If Аналитика = .Item(p, Дерево_Аналитика) Then
                If .Item(p, Дерево_Вид_поля) = "Контекст" Then
                    Значение.Focus()
                    Exit Sub
                End If
            Else
                Спрятать_все_поля()
                Аналитика = .Item(p, Дерево_Аналитика)
                Вид_аналитики = .Item(p, Дерево_Вид_аналитики)
                Dim code_анал As Long = .Item(p, Дерево_Код_аналитики)
                Select Case .Item(p, Дерево_Вид_поля)
                    ' Root and current-filter rows have no field kind and leave the panel empty.
                    Case String.Empty
                    Case "Бит"
                        Да_нет.Visible = True
                        Dim cur_value As Главный.ФильтрАналитикаЗначения = Главный.ФильтрАналитикаПолучитьЗначения(spid, code_анал)
                        Не_обновлять = True
                        Select Case Аналитика
                            ' Two states only: a stored Да checks Да, and any other value or none
                            ' checks Нет; the third button is disabled.
                            Case "Удален", "Проект"
                                If cur_value IsNot Nothing Then
                                    Select Case cur_value.Наименование
                                        Case "Да"
                                            Да.Checked = True
                                        Case Else  '"Нет"
                                            Нет.Checked = True
                                    End Select
                                Else
                                    Нет.Checked = True
                                End If
                                Не_важно.Enabled = False
                                Не_важно.Text = "Не важно"
                            ' Here the third button means Частично, and with nothing stored all
                            ' three stay unchecked.
                            Case "Отгружен", "Оплачен"
                                If cur_value IsNot Nothing Then
                                    Select Case cur_value.Наименование
                                        Case "Да"
                                            Да.Checked = True
                                        Case "Нет"
                                            Нет.Checked = True
                                        Case "Частично"
                                            Не_важно.Checked = True
                                        Case Else
                                            Да.Checked = False
                                            Нет.Checked = False
                                            Не_важно.Checked = False
                                    End Select
                                Else
                                    Да.Checked = False
                                    Нет.Checked = False
                                    Не_важно.Checked = False
                                End If
                                Не_важно.Enabled = True
                                Не_важно.Text = "Частично"
                            ' No stored value means Нет; a stored value other than Да or Нет
                            ' checks Не важно.
                            Case "Отложен"
                                If cur_value IsNot Nothing Then
                                    Select Case cur_value.Наименование
                                        Case "Да"
                                            Да.Checked = True
                                        Case "Нет"
                                            Нет.Checked = True
                                        Case Else
                                            Не_важно.Checked = True
                                    End Select
                                Else
                                    Нет.Checked = True
                                End If
                                Не_важно.Enabled = True
                                Не_важно.Text = "Не важно"
                            ' No stored value means Не важно, which Запись_Аналитики stores as no
                            ' condition.
                            Case Else
                                If cur_value IsNot Nothing Then
                                    Select Case cur_value.Наименование
                                        Case "Да"
                                            Да.Checked = True
                                        Case "Нет"
                                            Нет.Checked = True
                                        Case Else
                                            Не_важно.Checked = True
                                    End Select
                                Else
                                    Не_важно.Checked = True
                                End If
                                Не_важно.Enabled = True
                                Не_важно.Text = "Не важно"
                        End Select
                        Не_обновлять = False
                    ' Signs offered: __ пусто, ## не пусто, = равно, ** содержит and <> не
                    ' содержит. With nothing stored, содержит and an empty text are shown.
                    Case "Контекст"
                        Не_обновлять = True
                        With Знак
                            .Visible = True
                            .ClearSelected()
                            .ClearItems()
                            .AddItem("__;пусто")
                            .AddItem("##;не пусто")
                            .AddItem("=;равно")
                            .AddItem("**;содержит")
                            .AddItem("<>;не содержит")
                            .OpenCombo()
                            .CloseCombo()
                        End With
                        Dim o As Главный.ФильтрАналитикаЗначения = Главный.ФильтрАналитикаПолучитьЗначения(spid, code_анал)
                        If o IsNot Nothing Then
                            Значение.Text = o.Наименование
                            Установить_Знак(o.Знак)
                        Else
                            Установить_Знак("**")
                            Значение.Text = String.Empty
                        End If
                        Надпись_Введите_значение.Visible = True
                        Значение.Visible = True
                        Не_обновлять = False
                    ' Stored dates come back as text in Значение1 and Значение2 and go straight
                    ' into the boxes; with nothing stored, both get Value 0.
                    Case "Дата"
                        Надпись_НачальнаяДата.Visible = True
                        НачальнаяДата.Visible = True
                        Надпись_КонечнаяДата.Visible = True
                        КонечнаяДата.Visible = True
                        Работа_с_интервалами_дат.Visible = True
                        Dim cur_value As Главный.ФильтрАналитикаЗначения = Главный.ФильтрАналитикаПолучитьЗначения(spid, code_анал)
                        Не_обновлять = True
                        If cur_value IsNot Nothing Then
                            НачальнаяДата.Text = cur_value.Значение1
                            КонечнаяДата.Text = cur_value.Значение2
                        Else
                            НачальнаяДата.Value = 0
                            КонечнаяДата.Value = 0
                        End If
                        Не_обновлять = False
                    Case "Время"
                        Надпись_Время1.Visible = True
                        Время1.Visible = True
                        Надпись_Время2.Visible = True
                        Время2.Visible = True

                        Dim cur_value As Главный.ФильтрАналитикаЗначения = Главный.ФильтрАналитикаПолучитьЗначения(spid, code_анал)
                        Не_обновлять = True
                        If cur_value IsNot Nothing Then
                            Время1.Text = cur_value.Значение1
                            Время2.Text = cur_value.Значение2
                        Else
                            Время1.Value = 0
                            Время2.Value = 0
                        End If
                        Не_обновлять = False
                    ' For "По сроку годности (количество дней)" the signs are =, > and < worded in
                    ' days, with no interval. Other numbers also offer <> and the interval [].
                    ' With nothing stored, the sign is = and both values are 0.
                    Case "Число"
                        Значение1.Visible = True
                        Надпись_Значение_с.Text = "Значение :"
                        Надпись_Значение_с.Visible = True
                        Не_обновлять = True
                        With Знак
                            .Visible = True
                            .ClearSelected()
                            .ClearItems()
                            If Аналитика = "По сроку годности (количество дней)" Then
                                .AddItem("=;до просрочки осталось дней >=")
                                .AddItem(">;просрочено дней >")
                                .AddItem("<;будет просрочено в течение дней")
                            Else
                                .AddItem("=;равно")
                                .AddItem("<>;не равно")
                                .AddItem(">;больше")
                                .AddItem("<;меньше")
                                .AddItem("[];в интервале")
                            End If
                            .OpenCombo()
                            .CloseCombo()
                        End With
                        Dim o As Главный.ФильтрАналитикаЗначения = Главный.ФильтрАналитикаПолучитьЗначения(spid, code_анал)
                        If o IsNot Nothing Then
                            Значение1.Text = o.Значение1
                            Значение2.Text = o.Значение2
                            Установить_Знак(o.Знак)
                            ' A stored interval shows the second value box and relabels the first
                            ' as the lower bound.
                            If o.Знак = "[]" Then
                                Надпись_по.Visible = True
                                Значение2.Visible = True
                                Надпись_Значение_с.Text = "Значение с:"
                            End If
                        Else
                            Установить_Знак("=")
                            Значение1.Text = "0"
                            Значение2.Text = "0"
                        End If
                        Не_обновлять = False
                    ' The nested filter's conditions are dropped each time such an analytic is
                    ' shown. Init_Список then loads the rows and reselects the stored ones.
                    Case "Список", "Текст"
                        Не_обновлять = True
                        With Знак
                            .Visible = True
                            .ClearSelected()
                            .ClearItems()
                            .AddItem("=;по выделенным")
                            .AddItem("<>;кроме выделенных")
                            .OpenCombo()
                            .CloseCombo()
                        End With
                        Установить_Знак("=")
                        Главный.ФильтрУдаление(Me.spid_for_2_filter)
                        Init_Список()
                        Не_обновлять = False
                End Select
                ' Marks the new analytic's rows and makes the topmost of them current while Redraw
                ' is off, so this method is not entered again. Example: clicking an analytic that
                ' already has conditions moves the current row up to its row in the current-filter
                ' branch.
                Select_Аналитика()
            End If
        End With
    End Sub


    ''' <summary>
    ''' Fills the list grid from RS_Список_записей_по_аналитике_в_фильтре for the shown analytic,
    ''' form and session, with both names quoted and single quotes doubled. It then walks the
    ''' current-filter branch of the tree and reselects the list rows of this analytic's stored
    ''' elements, setting their sign.
    ''' </summary>
    Public Sub Init_Список()
        strSQL = "exec RS_Список_записей_по_аналитике_в_фильтре @Аналитика='" & Replace(Аналитика, "'", "''") & "',@Наименование_формы='" & Replace(myfilter.Наименование_формы, "'", "''") & "',@spid=" & spid
        Me.Cursor = Cursors.WaitCursor
        Dim i, j As Integer
        With Список
            .Redraw = False
            ' ListBox selection lets several rows be selected at once; Запись_Аналитики stores one
            ' condition per selected row.
            .SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox
            .Styles.Fixed.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter
            .Styles.Fixed.TextEffect = C1.Win.C1FlexGrid.TextEffectEnum.Inset  'Объемный шрифт
            .Styles.Focus.BackColor = Color.FromArgb(35, 110, 100)
            .Styles.Focus.ForeColor = Color.White
            .Styles.Highlight.BackColor = .Styles.Focus.BackColor
            .Styles.Highlight.ForeColor = .Styles.Focus.ForeColor
            .Styles.EmptyArea.BackColor = .Styles.Normal.BackColor
            .ScrollBars = System.Windows.Forms.ScrollBars.Both
            .EditOptions = C1.Win.C1FlexGrid.EditFlags.None
            Главный.Заполнить_DataSource(.DataSource, strSQL)
            .ScrollTips = True
            .Cols.Fixed = 0
            .ExtendLastCol = True
            ' Column 0 holds the value stored for a selected row and is hidden when other columns
            ' exist to show the record; for "По партиям товара" columns 1 and 2 are hidden as
            ' well.
            If .Cols.Count > 1 Then .Cols(0).Visible = False

            Select Case Аналитика
                Case "По партиям товара"
                    .Cols(1).Visible = False
                    .Cols(2).Visible = False
                    Фильтр.Visible = True
            End Select

            .AutoSizeCols()
            ' No current row at first, so only the rows reselected below appear selected.
            If .Rows.Count > 1 Then .Row = -1
        End With


        With Дерево
            ' Starts at row 1, below the header at row 0, skips fltr rows and stops at the first
            ' root or anlt row, which ends the current-filter branch.
            For i = 1 To .Rows.Count - 1  'Проставляем элементы, соответствующие выделенным фильтрам
                Select Case .Rows(i).Item(Дерево_Тип)
                    Case "fltr"  'Эти варианты пропускаем
                    Case "root", "anlt"  'Как только мы добрались до этого элемента, заканчиваем цикл
                        Exit For
                    ' List redraw is off while a row is reselected, so Список_AfterSelChange,
                    ' which returns in that state, does not write each reselected row back.
                    Case "elmt"
                        Список.Redraw = False
                        If .Item(i, Дерево_Аналитика) = Аналитика Then
                            Select Case .Item(i, Дерево_Вид_поля)
                                Case "Текст"
                                    ' Текст elements are matched by their shown name in column 0,
                                    ' ignoring case and as a full match; Список elements by their
                                    ' stored code.
                                    j = Список.FindRow(CStr(.Item(i, Дерево_Наименование)), 1, 0, False, True, True)
                                    If j > 0 Then Список.Rows(j).Selected = True
                                Case "Список"
                                    j = Список.FindRow(.Item(i, Дерево_Код), 1, 0, True)
                                    If j > 0 Then Список.Rows(j).Selected = True
                            End Select
                            Установить_Знак(.Item(i, Дерево_Знак))
                        End If
                        Список.Redraw = True
                End Select
            Next
        End With


        Список.Visible = True
        Список.Redraw = True

        Выделить_все.Visible = True
        Снять_выделение.Visible = True
        Me.Cursor = Cursors.Arrow
    End Sub
#End Region

    ''' <summary>
    ''' Hides every editor of the right-hand panel, the Фильтр button included, before
    ''' Set_Список_RowSource shows the set for one field kind.
    ''' </summary>
    Public Sub Спрятать_все_поля()
        Знак.Visible = False
        Список.Visible = False
        Значение.Visible = False
        Надпись_Введите_значение.Visible = False
        Выделить_все.Visible = False
        Снять_выделение.Visible = False
        Значение1.Visible = False
        Значение2.Visible = False
        Надпись_Значение_с.Visible = False
        Надпись_по.Visible = False
        Надпись_НачальнаяДата.Visible = False
        НачальнаяДата.Visible = False
        Надпись_КонечнаяДата.Visible = False
        КонечнаяДата.Visible = False
        Работа_с_интервалами_дат.Visible = False
        Надпись_Время1.Visible = False
        Время1.Visible = False
        Надпись_Время2.Visible = False
        Время2.Visible = False
        Да_нет.Visible = False
        Фильтр.Visible = False
    End Sub

    ''' <summary>
    ''' Reacts to a sign the user picks: shows the second number box only for the interval sign []
    ''' and marks __ or ## so empty text may be stored. It then writes the condition. Nothing
    ''' happens while editors are filled or when no entry is selected, and an entry with empty text
    ''' is not written.
    ''' </summary>
    Private Sub Знак_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Знак.TextChanged
        If Не_обновлять Then Exit Sub
        With Знак
            If .SelectedIndex = -1 Then Exit Sub
            Dim s As String = .Columns(1).Value.ToString
            Dim l As Integer = Len(s)
            ' The flag stays set until the next Контекст write clears it.
            If .Columns(0).Value = "__" OrElse .Columns(0).Value = "##" Then
                isEmptyOrNoEmptyChoosed = True
            End If
            If l <> 0 Then
                Select Case .Columns(0).Value
                    Case "[]"
                        Надпись_по.Visible = True
                        Значение2.Visible = True
                        Надпись_Значение_с.Text = "Значение с:"
                    Case Else
                        Надпись_по.Visible = False
                        Значение2.Visible = False
                        Надпись_Значение_с.Text = "Значение :"
                End Select
                Запись_Аналитики()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Selects the sign entry that FindString returns for the code, searching from the first entry
    ''' in column 0; an unknown code leaves the selection as it was. A new selection can raise
    ''' Знак_TextChanged, which writes unless Не_обновлять is set.
    ''' </summary>
    Public Sub Установить_Знак(ByVal Строка As String)
        Dim p As Integer
        With Знак
            p = .FindString(Строка, 0, 0)
            If p >= 0 Then
                .SelectedIndex = p
            End If
        End With
    End Sub

    ''' <summary>
    ''' Typing replaces the whole text.
    ''' </summary>
    Private Sub Значение_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Значение.GotFocus
        Значение.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter moves the focus to the tree; leaving the box validates it, and Значение_Validated
    ''' writes the condition.
    ''' </summary>
    Private Sub Значение_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Значение.KeyPress
        If Asc(e.KeyChar) = 13 Then
            Дерево.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Text conditions are written when the box is left, not on each keystroke.
    ''' </summary>
    Private Sub Значение_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Значение.Validated
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Rebuilds only the current-filter branch. It removes the old branch at row 0 together with
    ''' its children, re-marks the shown analytic, then adds a row through Add_to_Дерево for each
    ''' record of Дерево_по_текущему_фильтру for spid. Each record gives type, parent name and name,
    ''' and children attach to their parent by name, so a parent must come before its children; a
    ''' record whose parent is not found is skipped.
    ''' </summary>
    Public Sub Requery_Дерево()
        With Дерево
            .Redraw = False
            ' Only a row 0 named exactly "Текущий фильтр" is taken as the old branch and removed.
            If .Item(0, Дерево_Наименование) = "Текущий фильтр" Then
                Dim node As C1.Win.C1FlexGrid.Node
                node = .Rows(0).Node
                node.RemoveNode()
            End If
            .Redraw = True

            ' This runs before the new branch exists; its fltr rows get My_Select as they are
            ' added below.
            Select_Аналитика()

            ' The session code goes into the command text as a number.
            strSQL = "Дерево_по_текущему_фильтру " & spid
            Dim dr As SqlClient.SqlDataReader = Nothing
            ' Any error here is shown. The tree is then left with no current-filter branch.
            Try
                dr = Главный.Заполнить_Reader(strSQL)
            Catch ex As Exception
                MessageBox.Show(Me, String.Format("Ошибка" & vbCrLf & "{0}", ex.Message), String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            If dr Is Nothing Then Exit Sub
            With dr
                ' No rows means no conditions: the reader is closed and the tree stays without the
                ' branch.
                If Not .HasRows Then
                    dr.Close()
                    Exit Sub
                End If
            End With
            .Redraw = False
            While dr.Read
                Dim idx As Integer = Add_to_Дерево(dr.Item("Тип"), dr.Item("Родитель"), dr.Item("Наименование"))
                If idx < 0 Then Continue While
                .Item(idx, Дерево_Тип) = dr.Item("Тип")
                Select Case dr.Item("Тип")
                    Case "cur_fltr"
                        .Item(idx, Дерево_Вид_аналитики) = String.Empty   'Вид аналитики
                        .Item(idx, Дерево_Аналитика) = String.Empty   'Аналитика  
                        .Item(idx, Дерево_Вид_поля) = String.Empty   'Вид поля 
                        .Item(idx, Дерево_Код_аналитики) = 0            'Код анал
                    Case "fltr"
                        .Item(idx, Дерево_Вид_аналитики) = dr.Item("Вид аналитики")
                        .Item(idx, Дерево_Аналитика) = dr.Item("Аналитика")
                        .Item(idx, Дерево_Вид_поля) = dr.Item("Вид поля")
                        .Item(idx, Дерево_Код_аналитики) = dr.Item("Код аналитики")
                        ' The shown analytic's row in the new branch gets the selection style, for
                        ' example right after its condition is written.
                        If .Item(idx, Дерево_Аналитика) = Аналитика Then .Rows(idx).Style = .Styles("My_Select")
                    Case "elmt"
                        .Item(idx, Дерево_Вид_аналитики) = dr.Item("Вид аналитики")
                        .Item(idx, Дерево_Аналитика) = dr.Item("Аналитика")
                        .Item(idx, Дерево_Вид_поля) = dr.Item("Вид поля")
                        .Item(idx, Дерево_Код_аналитики) = dr.Item("Код аналитики")
                        ' Sign and code are kept for Init_Список, which reselects list rows from
                        ' them.
                        .Item(idx, Дерево_Знак) = dr.Item("Знак")
                        .Item(idx, Дерево_Код) = dr.Item("Код")
                    Case Else
                End Select
            End While
            dr.Close()
            ' Scrolls back to the top, where the new branch sits.
            .ShowCell(0, 0)
            .Redraw = True
        End With
    End Sub




    ''' <summary>
    ''' Gives My_Select to each anlt and fltr row of the shown analytic and Normal to the others of
    ''' those types, scanning from the last row up to row 1. Each match becomes current in turn, so
    ''' the topmost one ends as the current row. Redraw is off meanwhile, so setting Row does not
    ''' run AfterRowColChange, and nothing happens during the first tree build.
    ''' </summary>
    Public Sub Select_Аналитика()
        Dim lastRow As Integer
        If Аналитика = "Первая прорисовка дерева" Then Exit Sub
        With Дерево
            .Redraw = False
            For lastRow = .Rows.Count - 1 To 1 Step -1
                Select Case .Rows(lastRow).Item(Дерево_Тип)
                    Case "fltr", "anlt"
                        If .Item(lastRow, Дерево_Аналитика) = Аналитика Then
                            .Rows(lastRow).Style = .Styles("My_Select")
                            .Row = lastRow
                        Else
                            .Rows(lastRow).Style = .Styles.Normal
                        End If
                End Select
            Next
            .Redraw = True
        End With
    End Sub

    ''' <summary>
    ''' Selects every list row with redraw off, so AfterSelChange writes nothing per row, then
    ''' writes once.
    ''' </summary>
    Private Sub Выделить_все_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Выделить_все.Click
        Dim cnt As Integer

        With Список
            cnt = .Rows.Count
            ' The count includes row 0: a grid of 31 rows already asks, and answering No changes
            ' nothing.
            If cnt > 30 AndAlso MsgBox("Действительно выделить " & cnt & " элементов списка ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

            .Redraw = False
            ' Rows from 1 on are selected; the loop reuses cnt as its counter.
            For cnt = 1 To .Rows.Count - 1
                .Rows(cnt).Selected = True
            Next
            .Redraw = True
        End With
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Clears every selection from row 1 on with redraw off, then writes once, which leaves this
    ''' analytic with no list condition.
    ''' </summary>
    Private Sub Снять_выделение_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Снять_выделение.Click
        With Список
            .Redraw = False
            For i As Integer = 1 To .Rows.Count - 1
                .Rows(i).Selected = False
            Next
            .Redraw = True
        End With
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Writes on each selection change the user makes; changes made by code with Redraw off are
    ''' ignored here.
    ''' </summary>
    Private Sub Список_AfterSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles Список.AfterSelChange
        With Список
            If Not .Redraw Then Exit Sub
        End With
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Drops the conditions of the analytic on the current tree row for spid, then moves to row 0
    ''' and rebuilds the panel and the tree. An analytic must be shown and the current row must be
    ''' below row 0.
    ''' </summary>
    Public Sub Delete_filter()
        If Аналитика = String.Empty Then Exit Sub
        Dim n As Integer
        Dim code_анал As Long

        With Дерево
            n = .Row
            If n < 1 Then Exit Sub
            code_анал = CLng(.Item(n, Дерево_Код_аналитики))
            Главный.ФильтрУдаление(spid, code_анал)
            ' Moving to row 0 with Redraw on raises AfterRowColChange; row 0 is a header row, so
            ' the panel ends up empty.
            .Row = 0
        End With

        Try
            Set_Список_RowSource()
        Catch
        End Try

        Requery_Дерево()
    End Sub

    Private Sub Значение1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Значение1.GotFocus
        Значение1.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter goes from the first value to the second when the interval shows it, else to the tree;
    ''' leaving the box validates it and writes the condition.
    ''' </summary>
    Private Sub Значение1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Значение1.KeyPress
        If Asc(e.KeyChar) = 13 Then
            If Значение2.Visible Then
                Значение2.Focus()
            Else
                Дерево.Focus()
            End If
        End If
    End Sub

    Private Sub Значение2_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Значение2.GotFocus
        Значение2.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter in the second value goes back to the first while that is visible, else to the tree.
    ''' </summary>
    Private Sub Значение2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Значение2.KeyPress
        If Asc(e.KeyChar) = 13 Then
            If Значение1.Visible Then
                Значение1.Focus()
            Else
                Дерево.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Text that is not a number is refused and the focus kept. Otherwise the normalised text is
    ''' put back and written. Example: " 12.5 " becomes "12,5".
    ''' </summary>
    Private Sub Значение1_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Значение1.Validating
        Dim s As String = Конвертация_текста_в_число(Значение1.Text)
        If String.IsNullOrEmpty(s) Then
            MsgBox("Введите число")
            e.Cancel = True
            Exit Sub
        End If
        Значение1.Text = s
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Trims the text, turns each "." into "," and returns empty unless IsNumeric accepts the
    ''' result under the current culture. For the listed day-count and counter analytics, the value
    ''' is then made a whole number. Example, with a comma as decimal separator: "2.5" becomes
    ''' "2,5", and "2" for a day count.
    ''' </summary>
    Function Конвертация_текста_в_число(ByVal s As String) As String
        s = Replace(s.Trim, ".", ",")
        If Not IsNumeric(s) Then Return String.Empty
        Select Case Аналитика
            Case "По сроку годности (количество дней)",
                "По количеству дней отсрочки платежа",
                "По коду-счетчику документа",
                "По коду-счетчику товара",
                "По коду-счетчику партии товара",
                "По количеству дней отсрочки платежа в договоре",
                "По количеству дней до окончания лицензии",
                "По коду-счетчику партнера"

                ' CLng rounds half to even, so 2,5 gives 2 and 3,5 gives 4; a value outside the
                ' Long range makes it throw.
                s = CLng(s).ToString
        End Select
        Return s
    End Function

    ''' <summary>
    ''' Works like the first value's check, for the upper bound of the interval.
    ''' </summary>
    Private Sub Значение2_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Значение2.Validating
        Dim s As String = Конвертация_текста_в_число(Значение2.Text)
        If String.IsNullOrEmpty(s) Then
            MsgBox("Введите число")
            e.Cancel = True
            Exit Sub
        End If
        Значение2.Text = s
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Enter moves on to the end date.
    ''' </summary>
    Private Sub НачальнаяДата_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles НачальнаяДата.KeyPress
        If Asc(e.KeyChar) = 13 Then
            КонечнаяДата.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Skipped while the interval dialog fills the dates; an unparsable date is refused and the
    ''' focus kept.
    ''' </summary>
    Private Sub НачальнаяДата_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles НачальнаяДата.Validating
        If Не_обновлять Then Exit Sub
        If Not IsDate(НачальнаяДата.Text) Then
            MsgBox("Введите дату")
            e.Cancel = True
            Exit Sub
        End If
        ' An empty end date means the interval is not complete: the focus moves to it and nothing
        ' is written.
        If КонечнаяДата.Text = String.Empty Then
            КонечнаяДата.Focus()
        Else
            Проверка_Дат()
        End If
    End Sub

    Private Sub КонечнаяДата_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles КонечнаяДата.KeyPress
        If Asc(e.KeyChar) = 13 Then
            Дерево.Focus()
        End If
    End Sub

    ''' <summary>
    ''' After a valid end date, the pair's order is checked and, if right, written.
    ''' </summary>
    Private Sub КонечнаяДата_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles КонечнаяДата.Validating
        If Не_обновлять Then Exit Sub
        If Not IsDate(КонечнаяДата.Text) Then
            MsgBox("Введите дату")
            e.Cancel = True
            Exit Sub
        End If
        Проверка_Дат()
    End Sub

    ''' <summary>
    ''' Не_обновлять stops the date Validating handlers while the interval dialog fills both dates.
    ''' They are then checked and written once (not while a field is left empty, no period chosen).
    ''' </summary>
    Private Sub Работа_с_интервалами_дат_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Работа_с_интервалами_дат.Click
        Не_обновлять = True
        Dim frm As New Интервалы_дат(Me)
        frm.ShowDialog()
        frm.Dispose()
        Не_обновлять = False
        If IsDate(НачальнаяДата.Text) AndAlso IsDate(КонечнаяДата.Text) Then Проверка_Дат()
    End Sub

    ''' <summary>
    ''' Writes only when the start is not after the end; equal dates pass. Otherwise it warns and
    ''' puts the focus back on the start date, and the stored condition stays.
    ''' </summary>
    Sub Проверка_Дат()
        If CDate(НачальнаяДата.Text) > CDate(КонечнаяДата.Text) Then
            MsgBox("Начальная дата не должна быть больше конечной.")
            НачальнаяДата.Focus()
            Exit Sub
        End If
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Works like Проверка_Дат for the two times: equal times pass, and a first time after the
    ''' second is refused.
    ''' </summary>
    Sub Проверка_Времени()
        If CDate(Время1.Text) > CDate(Время2.Text) Then
            MsgBox("Первое время не должно быть больше второго.")
            Время1.Focus()
            Exit Sub
        End If
        Запись_Аналитики()
    End Sub

    Private Sub Время1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Время1.KeyPress
        If Asc(e.KeyChar) = 13 Then
            Время2.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Skipped while Не_обновлять is set. An empty second time sends the focus there instead of
    ''' checking the pair.
    ''' </summary>
    Private Sub Время1_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Время1.Validating
        If Не_обновлять Then Exit Sub
        If Not IsDate(Время1.Text) Then
            MsgBox("Введите время")
            e.Cancel = True
            Exit Sub
        End If
        If Время2.Text = String.Empty Then
            Время2.Focus()
        Else
            Проверка_Времени()
        End If
    End Sub

    Private Sub Время2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Время2.KeyPress
        If Asc(e.KeyChar) = 13 Then
            Дерево.Focus()
        End If
    End Sub

    Private Sub Время2_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Время2.Validating
        If Не_обновлять Then Exit Sub
        If Not IsDate(Время2.Text) Then
            MsgBox("Введите время")
            e.Cancel = True
            Exit Sub
        End If
        Проверка_Времени()
    End Sub

    ''' <summary>
    ''' Each of the three yes/no buttons writes on change, unless the change comes from filling the
    ''' editor.
    ''' </summary>
    Private Sub Да_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Да.CheckedChanged
        If Не_обновлять Then Exit Sub
        Запись_Аналитики()
    End Sub

    Private Sub Нет_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Нет.CheckedChanged
        If Не_обновлять Then Exit Sub
        Запись_Аналитики()
    End Sub

    Private Sub Не_важно_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Не_важно.CheckedChanged
        If Не_обновлять Then Exit Sub
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Only for "По партиям товара": opens a second instance of this form on the nested session
    ''' code, for the form name "Работа с фильтром.По партиям товара". After that dialog closes, the
    ''' list is reloaded.
    ''' </summary>
    Private Sub Фильтр_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Фильтр.Click
        Select Case Аналитика
            Case "По партиям товара"
                Dim frm2 As New Работа_с_фильтром(Me)
                With frm2
                    .myfilter.Наименование_формы = "Работа с фильтром.По партиям товара"
                    .myfilter.spid = Me.spid_for_2_filter
                    .ShowDialog()
                    .Dispose()
                End With
                frm2 = Nothing
                Init_Список()

        End Select

    End Sub

    ''' <summary>
    ''' Picking a saved filter loads it into the session, except while the list is being filled or
    ''' set on Load.
    ''' </summary>
    Private Sub Сохраненные_фильтры_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Сохраненные_фильтры.TextChanged
        If Не_обновлять Then Exit Sub
        Сохраненные_фильтры_Requery()
    End Sub

    ''' <summary>
    ''' Resets to the default filter. When it is already selected, setting the same text would raise
    ''' no change, so the load runs directly; otherwise the new text loads it through TextChanged.
    ''' </summary>
    Private Sub Удалить_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Удалить.Click
        With Сохраненные_фильтры
            If .Text = DefaultFilter Then
                Сохраненные_фильтры_Requery()
                Requery_Дерево()
            Else
                .Text = DefaultFilter
            End If
        End With
    End Sub

    ''' <summary>
    ''' Saves the session's conditions, refusing when ФильтрКоличествоЗаписей gives 0. Nothing is
    ''' saved for последний. по умолчанию creates a new named record through the Новая_запись
    ''' dialog. A named filter is overwritten by Фильтр_изменение after a confirmation.
    ''' </summary>
    Private Sub Запись_фильтра_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Запись_фильтра.Click
        'Проверки
        If Главный.ФильтрКоличествоЗаписей(spid) = 0 Then
            MsgBox("Фильтр не настроен.")
            Exit Sub
        End If
        'Настройка записи выделенного фильтра в базе
        With Сохраненные_фильтры
            Select Case .Text
                Case LastFilter
                    Exit Sub
                Case DefaultFilter
                    'Фильтр по умолчанию в базе отсутствует, но он всегда сохраняется. Поэтому здесь создается новая запись фильтра как делалось ранее, т.е. с варинтом "новая запись фильтра" и с вводом имени фильтра.
                    Using cscr As New Новая_запись
                        With cscr
                            .Таблица = "Фильтр_в_формах"
                            .spid = spid
                            .Наименование_формы = myfilter.Наименование_формы
                            .ShowDialog(Me)
                            ' A positive new code means a record was made; the list is then
                            ' reloaded and the new name selected.
                            Dim b As Integer = .Новый_Код
                            Dim s As String = .Новое_Наименование
                            If b > 0 Then
                                Init_Сохраненные_фильтры()
                                Установить_Сохраненные_фильтры(s)
                            End If
                        End With
                    End Using
                Case Else
                    If MessageBox.Show(Me, "Переписать сохраненный фильтр?", "Внимание!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Exit Sub
                    Using cmd = Главный.cnn.CreateCommand
                        cmd.CommandText = "Фильтр_изменение"
                        cmd.CommandType = CommandType.StoredProcedure
                        ' CommandTimeout is in seconds: up to an hour.
                        cmd.CommandTimeout = 3600
                        cmd.Parameters.AddWithValue("@spid", spid)
                        cmd.Parameters.AddWithValue("@Наименование_формы", myfilter.Наименование_формы)
                        cmd.Parameters.AddWithValue("@Наименование", Сохраненные_фильтры.Text)
                        ' The procedure's return value comes back through a parameter of direction
                        ' ReturnValue; -1 makes the message from @Сообщение (up to 300 characters)
                        ' show.
                        cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                        cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output
                        cmd.ExecuteNonQuery()
                        If cmd.Parameters("Return").Value = -1 Then
                            MessageBox.Show(Me, cmd.Parameters("@Сообщение").Value, "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End Using
            End Select
        End With
    End Sub
    ''' <summary>
    ''' Opens the saved-filter management dialog with the current code, then reloads the list. It
    ''' selects the filter whose code the dialog returns; when that code is not in the list, the
    ''' name for the form's own CodFilter; else по умолчанию. Finally the selection is loaded into
    ''' the session. Example: the dialog returns 7, row 7 is gone and CodFilter is 3, so filter 3 is
    ''' shown; the dialog returns 0, so по умолчанию is shown.
    ''' </summary>
    Private Sub Работа_с_сохраненными_фильтрами_Click(sender As System.Object, e As System.EventArgs) Handles Работа_с_сохраненными_фильтрами.Click
        Dim cod As Integer = 0
        Using frm As New Работа_с_таблицей
            With frm
                .CodFilter = CodFilter
                .Таблица = "Фильтр_в_формах"
                .Наименование_формы = myfilter.Наименование_формы
                .ShowOptionDefaultFilter = ShowOptionDefaultFilter
                .ShowDialog(Me)
            End With
            cod = frm.CodFilter
        End Using
        Init_Сохраненные_фильтры()
        Dim filterName As String = Nothing
        If cod > 0 Then
            filterName = FindSavedFilterName(cod)
            If String.IsNullOrEmpty(filterName) AndAlso CodFilter <> 0 Then filterName = FindSavedFilterName(CodFilter)
        End If
        If String.IsNullOrEmpty(filterName) Then
            Установить_Сохраненные_фильтры(DefaultFilter)
        Else
            Установить_Сохраненные_фильтры(filterName)
        End If
        Сохраненные_фильтры_Requery()
    End Sub

    ''' <summary>
    ''' Searches the rows of the saved-filter list's DataTable for that code and returns the row's
    ''' name, or Nothing when none matches; the list must have been filled by
    ''' Init_Сохраненные_фильтры.
    ''' </summary>
    Private Function FindSavedFilterName(cod As Integer) As String
        For Each row As DataRow In CType(Сохраненные_фильтры.DataSource, DataTable).Rows
            If row("Код фильтра в форме") = cod Then Return row("Наименование")
        Next

        Return Nothing
    End Function
End Class
