' Fills a grid from a stored procedure called with Наименование_формы and edits the selected row
' of the Фильтр_в_формах table: rename, shared flag, default flag, delete and duplicate, each
' written to the database at once. Load picks the table's field names from Таблица, then
' Init_Список fills the grid and sets its current row. Each selection change runs
' Переход_на_запись, which copies the record into the editors while inLoadData is set, so their
' change events write nothing. The editors' Validating, Validated and CheckedChanged handlers then
' save changes for the code in hidden column 0 of the current row, read through
' GetCurrentRecordId.
Imports System.Data.SqlClient

Public Class Работа_с_таблицей

    ''' <summary>
    ''' Read by Load and Init_Список, so it must be set before the form loads; only
    ''' "Фильтр_в_формах" gets field names and a list query.
    ''' </summary>
    Public Таблица As String

    Public Новый_Код As Integer

    Public Новое_Наименование As String

    ''' <summary>
    ''' Passed to the list procedure and used to scope the one-default-per-form check.
    ''' </summary>
    Public Наименование_формы As String

    ''' <summary>
    ''' Shows the default-filter box on Load, and is the only condition under which
    ''' Переход_на_запись reads the default flag.
    ''' </summary>
    Public ShowOptionDefaultFilter As Boolean

    Private Наименование_поля_Код As String
    Private Наименование_поля_Наименование As String

    Private strSQL As String

    Private cmd As New SqlCommand

    ''' <summary>
    ''' Set while editors are filled from code; every change and validation handler returns at once
    ''' while it is True.
    ''' </summary>
    Private inLoadData As Boolean

    Public Sub New()
        InitializeComponent()
        ' Attached here rather than with Handles, so Удалить_Click has no Handles clause.
        AddHandler Удалить.Click, AddressOf Удалить_Click
    End Sub

    Private Sub Работа_с_таблицей_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cmd.Connection = cnn
        ' SqlCommand timeout is in seconds.
        cmd.CommandTimeout = 3000

        ' The field names that later queries splice into SQL between brackets are assigned only in
        ' this case.
        Select Case Таблица
            Case "Фильтр_в_формах"
                Наименование_поля_Наименование = "Наименование фильтра"
                Наименование_поля_Код = "Код фильтра в форме"
                Надпись_Наименование.Text = Наименование_поля_Наименование
                defaultFilterCheckBox.Visible = ShowOptionDefaultFilter
        End Select
        ' codFilterValue comes from the CodFilter setter; 0 makes the list select its first row.
        Call Init_Список(True, codFilterValue)
    End Sub

    Private Sub Работа_с_таблицей_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    End Sub

    Private Sub Работа_с_таблицей_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
    End Sub

    Private Sub Выход_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Выход.Click
        Me.Close()
    End Sub

    Public Sub Init_Список(ByVal initialize As Boolean, ByVal id As Integer)
        Select Case Таблица
            Case "Фильтр_в_формах"
                ' Apostrophes are doubled so the form name stays one quoted T-SQL literal, e.g.
                ' a'b becomes 'a''b'; Nothing becomes an empty string.
                strSQL = String.Format("exec RS_Список_сохраненных_фильтров_для_редактирования '{0}'", If(Наименование_формы, String.Empty).Replace("'", "''"))
        End Select

        Cursor = Cursors.WaitCursor
        With Список
            ' Painting is held off until the data is bound and columns are sized.
            .Redraw = False
            If initialize Then
                ' Leaves only the header row before the styles are set and the data is bound.
                .Rows.Count = 1
                ' смена выделения курс на выделение строки
                .SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
                ' Выравнивание заголовка по центру
                .Styles.Fixed.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter
                ' Белый текст заголовка
                .Styles.Fixed.TextEffect = C1.Win.C1FlexGrid.TextEffectEnum.Inset
                ' Делаем цвет выделения зеленым
                .Styles.Focus.BackColor = Color.FromArgb(35, 110, 100)
                .Styles.Focus.ForeColor = Color.White
                ' Highlight takes the focus colours, so the selected row looks the same whether or
                ' not the grid has focus.
                .Styles.Highlight.BackColor = .Styles.Focus.BackColor
                .Styles.Highlight.ForeColor = .Styles.Focus.ForeColor
                ' цвет области с данными
                .Styles.EmptyArea.BackColor = .Styles.Normal.BackColor
                .ScrollBars = ScrollBars.Both
                .EditOptions = C1.Win.C1FlexGrid.EditFlags.None
                .ScrollOptions = .ScrollOptions And C1.Win.C1FlexGrid.ScrollFlags.AlwaysVisible
                .Cols.Fixed = 0
                .ExtendLastCol = True
            End If
            Call Заполнить_DataSource(.DataSource, strSQL)
            ' Column 0 holds the record code read by GetCurrentRecordId and the id search below,
            ' so it is hidden rather than removed.
            If .Cols.Count > 1 Then
                .Cols(0).Visible = False
                .Cols(3).Visible = False
            End If
            .AutoSizeCols()
            .Redraw = True
            ' Row 0 is the header, so more than one row means at least one record; setting .Row
            ' raises AfterSelChange, which loads the editors.
            If .Rows.Count > 1 Then
                If id = 0 Then
                    .Row = 1
                Else
                    ' Selects the first row whose column 0 equals id; if none matches, the current
                    ' row is left unchanged.
                    For i = 1 To .Rows.Count - 1
                        If .Rows(i).Item(0) = id Then
                            .Row = i
                            Exit For
                        End If
                    Next i
                End If
            Else
                Надпись_Наименование.Visible = False
                Наименование.Visible = False
                Удалить.Visible = False
                sharedFilterCheckBox.Visible = False
            End If
        End With
        Cursor = Cursors.Arrow
    End Sub

    Private codFilterValue As Integer

    ''' <summary>
    ''' The getter returns the code of the row now selected, not the value stored by the setter,
    ''' which only seeds the first selection on Load.
    ''' </summary>
    Public Property CodFilter() As Integer
        Get
            Return GetCurrentRecordId()
        End Get
        Set(ByVal value As Integer)
            codFilterValue = value
        End Set
    End Property

    Private Function GetCurrentRecordId() As Integer
        With Список
            ' Row 0 is the header and -1 means no selection, so both give 0, which every caller
            ' treats as no record.
            Return If(.Row < 1, 0, .Item(.Row, 0))
        End With
    End Function

    Private oldName As String

    Public Sub Переход_на_запись()
        Dim id = GetCurrentRecordId()
        ' The editors are cleared first, so a code with no matching row leaves an empty name and
        ' an unchecked shared box.
        inLoadData = True
        Наименование.Text = String.Empty
        sharedFilterCheckBox.Checked = False
        Using cmd = cnn.CreateCommand()
            With cmd
                .CommandText = "Select * from [" & Таблица & "] Where [" & Наименование_поля_Код & "]=" & id
                Using Reader = cmd.ExecuteReader
                    If Reader.Read() Then
                        Наименование.Text = Reader(Наименование_поля_Наименование)
                        oldName = Наименование.Text
                        ' The default flag is read only where the caller shows its box; Visible itself reads
                        ' False while the form is not yet shown (the first row is loaded from Load).
                        sharedFilterCheckBox.Checked = CBool(Reader("Общедоступный"))
                        If ShowOptionDefaultFilter Then defaultFilterCheckBox.Checked = CBool(Reader("По умолчанию"))
                    End If
                    Reader.Close()
                End Using
            End With
        End Using
        inLoadData = False
    End Sub

    Private Sub Список_AfterRowColChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles Список.AfterRowColChange
    End Sub

    Private Sub Список_AfterSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles Список.AfterSelChange
        Call Переход_на_запись()
    End Sub

    Private Sub Наименование_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Наименование.KeyPress
        ' Enter (character 13) moves focus to the grid, which raises Validating and Validated on
        ' the name box and so saves it.
        If Asc(e.KeyChar) = 13 Then
            Список.Focus()
        End If
    End Sub

    Private Sub Наименование_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles Наименование.Validated
        If inLoadData Then Return

        Dim id = GetCurrentRecordId()
        If id = 0 Then Return

        Using cmd = cnn.CreateCommand()
            cmd.CommandText = String.Format("UPDATE [{0}] SET [{1}]=@Name WHERE [{2}]={3}", Таблица, Наименование_поля_Наименование, Наименование_поля_Код, id)
            cmd.Parameters.AddWithValue("@Name", Наименование.Text)
            cmd.ExecuteNonQuery()
        End Using
        ' The saved name is the new baseline, or the next Validating takes it for a duplicate of itself.
        oldName = Наименование.Text
    End Sub

    ''' <summary>
    ''' Shows an error and returns False for a blank name, a name with an apostrophe, or a name
    ''' already present in the given column; returns True otherwise.
    ''' </summary>
    Friend Shared Function ПроверитьНаименование(имяТаблицы As String, имяПоля As String, проверяемоеИмя As String) As Boolean
        ' The trimmed text is used only for the blank and apostrophe tests.
        Dim Name As String = IIf(проверяемоеИмя IsNot Nothing, проверяемоеИмя.Trim, String.Empty)
        If String.IsNullOrEmpty(Name) Then
            MessageBox.Show("Заполните поле.", String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        If Name.Contains("'") Then
            MessageBox.Show("Вместо апострофа используйте кавычки.", String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim exists As Boolean
        Using cmd = cnn.CreateCommand()
            ' Table and column names are inserted between brackets, the value goes in as a
            ' parameter; NOLOCK reads without taking shared locks.
            cmd.CommandText = String.Format("SELECT TOP 1 [{1}] FROM [{0}] WITH(NOLOCK) WHERE [{1}]=@Name", имяТаблицы, имяПоля)
            ' The lookup uses the text as passed, untrimmed, so " abc" is searched with its
            ' leading space.
            cmd.Parameters.AddWithValue("@Name", проверяемоеИмя)
            Using rdr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                exists = rdr.Read()
            End Using
        End Using

        If exists Then
            MessageBox.Show(String.Format("{0} [{1}] уже существует.", имяПоля, проверяемоеИмя), String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Return True
    End Function

    Private Sub Наименование_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Наименование.Validating
        If inLoadData Then Return
        ' String.Compare is case-sensitive here, so renaming "abc" to "Abc" still runs the
        ' duplicate check; unchanged text skips it, since the record's own row would match.
        If String.Compare(oldName, Наименование.Text) = 0 Then Return
        ' Cancel keeps focus in the name box, and Validated then does not run, so a rejected name
        ' is never written.
        e.Cancel = Not ПроверитьНаименование(Таблица, Наименование_поля_Наименование, Наименование.Text)
    End Sub

    Private Sub sharedFilterCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles sharedFilterCheckBox.CheckedChanged
        If inLoadData Then Return
        Dim id = GetCurrentRecordId()
        If id = 0 Then Return

        Using cmd = cnn.CreateCommand()
            ' The flag is written as the literal '1' or '0' for the current code.
            cmd.CommandText = String.Format("UPDATE [{0}] SET [{1}]='{2}' WHERE [{3}]={4}", Таблица, "Общедоступный", IIf(sharedFilterCheckBox.Checked, 1, 0), Наименование_поля_Код, id)
            cmd.ExecuteNonQuery()
        End Using

        oldName = Наименование.Text
    End Sub

    Private Sub defaultFilterCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles defaultFilterCheckBox.CheckedChanged
        If inLoadData Then Return
        Dim id = GetCurrentRecordId()
        If id = 0 Then Return
        ' Only checking the box needs the uniqueness test; unchecking writes 0 directly below.
        If defaultFilterCheckBox.Checked = True Then
            Using cmd = cnn.CreateCommand
                ' Counts other default filters of the same user and form, excluding the current
                ' code; this query always targets Фильтр_в_формах, whatever Таблица holds.
                cmd.CommandText = "SELECT COUNT(*) FROM [Фильтр_в_формах] " &
                    "WHERE [Код фильтра в форме]<>@Код AND " &
                    "      [Имя пользователя]=@Пользователь AND " &
                    "      [Наименование формы]=@Форма AND " &
                    "      [По умолчанию]=1"
                cmd.Parameters.AddWithValue("@Код", id)
                ' Environment.UserName is the name of the user the process runs as.
                cmd.Parameters.AddWithValue("@Пользователь", If(Environment.UserName, String.Empty))
                cmd.Parameters.AddWithValue("@Форма", If(Наименование_формы, String.Empty))
                Using rdr = cmd.ExecuteReader(CommandBehavior.SingleResult)
                    If rdr.Read() Then
                        Dim res = rdr.GetInt32(0)
                        If res <> 0 Then
                            MessageBox.Show("Уже существует фильтр по умолчнию.", String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            ' The box is unchecked under inLoadData, so this handler re-enters,
                            ' returns at once and writes nothing.
                            inLoadData = True : defaultFilterCheckBox.Checked = False : inLoadData = False
                            Return
                        End If
                    End If
                End Using
            End Using
        End If

        Using cmd = cnn.CreateCommand()
            ' The flag is written as the literal '1' or '0' for the current code.
            cmd.CommandText = String.Format("UPDATE [{0}] SET [{1}]='{2}' WHERE [{3}]={4}", Таблица, "По умолчанию", IIf(defaultFilterCheckBox.Checked, 1, 0), Наименование_поля_Код, id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the selected saved filter after a confirmation and reloads the list, which then stands
    ''' on its first row.
    ''' </summary>
    Private Sub Удалить_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim id = GetCurrentRecordId()
        If id = 0 Then Return
        ' Choosing No cancels; the prompt shows the label text and the current name.
        If MsgBox("Удалить " & Надпись_Наименование.Text & " '" & Наименование.Text & "'?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "Внимание !") = MsgBoxResult.No Then Return
        Using cmd = cnn.CreateCommand()
            cmd.CommandText = String.Format("DELETE FROM [{0}] WHERE [{1}]=@Код", Таблица, Наименование_поля_Код)
            cmd.Parameters.AddWithValue("@Код", id)
            cmd.ExecuteNonQuery()
        End Using
        ' id 0 makes the reloaded list stand on its first row.
        Init_Список(False, 0)
        ' The first row may stand where the deleted one stood, raising no AfterSelChange: its editors are loaded here.
        Переход_на_запись()
    End Sub

    Private Sub duplicateButton_Click(sender As Object, e As EventArgs) Handles duplicateButton.Click
        ' A row below 1 means the list is empty or nothing is selected.
        If Список.Row < 1 Then
            MsgBox("Сначала создайте фильтр в предыдущей форме.")
            Return
        End If
        Dim Otvet = MsgBox("Продублировать Фильтр  '" & Наименование.Text & "'?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "Внимание !")
        If Otvet = vbNo Then
            Exit Sub
        End If
        Using cmd = cnn.CreateCommand()
            cmd.CommandText = "Фильтр_дублирование"
            cmd.CommandType = CommandType.StoredProcedure
            With cmd.Parameters
                .AddWithValue("@Код", GetCurrentRecordId())
                ' The procedure's return value comes back through this ReturnValue parameter.
                .Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                .Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output
                cmd.ExecuteNonQuery()

                ' -1 means the procedure refused, with its text in @Сообщение; any other value is
                ' used as a code, and Init_Список selects the row with that code in column 0, e.g.
                ' a return of 57 selects the row whose column 0 is 57.
                If .Item("Return").Value = -1 Then
                    MsgBox(.Item("@Сообщение").Value)
                Else
                    Init_Список(False, .Item("Return").Value)
                End If
            End With
        End Using
    End Sub
End Class
