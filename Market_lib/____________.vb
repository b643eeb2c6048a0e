''' <summary>
''' The dialog saves the current session's filter conditions as a named filter of a form. A caller
''' sets Таблица, spid and Наименование_формы before showing it, then reads Новый_Код and
''' Новое_Наименование after it closes. Новый_Код stays 0 unless a filter was saved. Load checks
''' access and resets the outputs.
''' </summary>
Public Class Новая_запись

    Public Таблица As String
    Public spid As Integer
    Public Наименование_формы As String
    Public Новый_Код As Integer
    Public Новое_Наименование As String

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
        ' Запись_фильтра_Click has no Handles clause, so this line is its only link to the button.
        ' It must follow InitializeComponent, which creates the button.
        AddHandler Запись_фильтра.Click, AddressOf Запись_фильтра_Click
    End Sub

    Private Sub Новая_запись_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A connection whose User ID is "service" skips the rights check. Otherwise a denied user
        ' sees the check's message, and the form closes before any field is set.
        If Not IsConnectionFromService(cnn) AndAlso (Not Права_доступа_к_справочникам(Таблица, "", True)) Then : Close() : Exit Sub : End If
        Select Case Таблица
            Case "Фильтр_в_формах"
                Надпись_Наименование.Text = "Наименование фильтра"
        End Select
        Новый_Код = 0
        Новое_Наименование = String.Empty
    End Sub
    Private Sub Новая_запись_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    End Sub
    Private Sub Выход_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Выход.Click
        Close()
    End Sub

    ''' <summary>
    ''' Saves the session's conditions (spid) as a new filter of this form under the typed name, which
    ''' must be filled, free of apostrophes and not yet used by any saved filter. The record is made for
    ''' the current user, Фильтр_изменение copies the conditions into it, and its code and name are
    ''' returned in Новый_Код and Новое_Наименование before the window closes.
    ''' </summary>
    Private Sub Запись_фильтра_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim name As String = Наименование.Text.Trim
        If Not Работа_с_таблицей.ПроверитьНаименование("Фильтр_в_формах", "Наименование фильтра", name) Then Exit Sub
        Dim code As Integer
        Using cmd = cnn.CreateCommand
            ' Both statements run in one batch, so ExecuteScalar returns the new row's identity
            ' from the SELECT.
            cmd.CommandText = "INSERT INTO [Фильтр_в_формах] ([Наименование формы], [Наименование фильтра], [Имя пользователя]) VALUES (@Форма, @Name, dbo.Пользователь()); SELECT CAST(SCOPE_IDENTITY() AS int)"
            ' A Nothing form name is sent as an empty string so that the parameter always carries
            ' a value.
            cmd.Parameters.AddWithValue("@Форма", If(Наименование_формы, String.Empty))
            cmd.Parameters.AddWithValue("@Name", name)
            code = CInt(cmd.ExecuteScalar)
        End Using
        Using cmd = cnn.CreateCommand
            cmd.CommandText = "Фильтр_изменение"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.Parameters.AddWithValue("@Наименование_формы", If(Наименование_формы, String.Empty))
            cmd.Parameters.AddWithValue("@Наименование", name)
            cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output
            cmd.ExecuteNonQuery()
            ' A return value of -1 means failure. The procedure's @Сообщение text is shown, and
            ' the window stays open with the outputs unchanged.
            If cmd.Parameters("Return").Value = -1 Then
                MessageBox.Show(Me, cmd.Parameters("@Сообщение").Value, "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End Using
        Новый_Код = code
        Новое_Наименование = name
        Close()
    End Sub

    Private Sub Наименование_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Наименование.KeyPress
        ' Enter (code 13) only moves focus to the save button; the user still has to press it to
        ' save.
        If Asc(e.KeyChar) = 13 Then Запись_фильтра.Focus()
    End Sub

End Class
