' Shared helpers for a Windows Forms client that talks to SQL Server over the one connection held
' in cnn. The text-command helpers run SQL that the caller builds, with long timeouts;
' Запрос_Integer and Cmd_ExecuteNonQuery turn failures into 0. The filter routines call stored
' procedures with parameters keyed by a process code and let exceptions through. Form_spid packs a
' window handle and the module-wide spid into one Integer key, and the user32 imports let a caller
' find the window under the mouse. An access check, a gradient painter and a read-only record of
' one filter row complete the module.
Imports System.Drawing
Imports System.Data.SqlClient

Partial Module Главный
    ''' <summary>
    ''' Every helper here runs its commands on this connection. ExecuteNonQuery, ExecuteScalar and
    ''' ExecuteReader need it already open, while SqlDataAdapter.Fill opens and closes it by itself
    ''' when it is closed.
    ''' </summary>
    Public cnn As System.Data.SqlClient.SqlConnection

    ''' <summary>
    ''' Module-wide code that Form_spid mixes into its keys. Each filter routine takes its own spid
    ''' argument, and that argument hides this field inside the routine.
    ''' </summary>
    Public spid As Integer

    ''' <summary>
    ''' Colour at the left edge of the gradient drawn by Градиент_в_форме.
    ''' </summary>
    Public Market_Green_Color As Color

    Public print_filter As String

#Region "Красивый фон для форм"

    Dim m_GradientBrush As Drawing2D.LinearGradientBrush
    Dim m_rectangle As Rectangle
    Dim i As Integer

#End Region

#Region "api функции"

    Private Declare Function SetCursorPosNative Lib "user32" Alias "SetCursorPos" (ByVal x As Integer, ByVal y As Integer) As Integer
    ''' <summary>
    ''' Both coordinates are narrowed with CInt, so a value outside the Integer range raises
    ''' OverflowException before the native call is made.
    ''' </summary>
    Public Function SetCursorPos(ByVal x As Long, ByVal y As Long) As Long
        Return SetCursorPosNative(CInt(x), CInt(y))
    End Function
    Public Declare Function WindowFromPoint Lib "user32" (ByVal xyPoint As POINTAPI) As Integer
    Public Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure
    Public Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As POINTAPI) As Integer
    ''' <summary>
    ''' Shared buffer: GetCursorPos fills it, then WindowFromPoint reads it.
    ''' </summary>
    Dim pt As POINTAPI

    Public Declare Auto Function GetWindowText Lib "user32" Alias "GetWindowText" (ByVal hWnd As Integer, ByVal lpString As System.Text.StringBuilder, ByVal cch As Integer) As Integer

#End Region

#Region "Процедуры общего применения"

    ''' <summary>
    ''' Reads the screen cursor position into pt and returns the handle of the window at that point,
    ''' or 0 when no window is there.
    ''' </summary>
    Public Function Дескриптор_окна_под_курсором() As Integer
        GetCursorPos(pt)
        Дескриптор_окна_под_курсором = WindowFromPoint(pt)
    End Function

    ''' <summary>
    ''' Builds a message from the current VB Err object, replacing error 5 with a fixed text, and
    ''' shows it with Retry and Cancel buttons. The MsgBoxResult value it returns lets the caller
    ''' repeat the failed step on Retry. It only makes sense while Err holds an error.
    ''' </summary>
    Public Function Вопрос_при_ошибке() As Integer
        Dim ErrMsg As String
        Select Case Err.Number
            Case 5
                ErrMsg = "Ошибка времени выполнения запроса."
            Case Else
                ErrMsg = Err.Description
        End Select
        Вопрос_при_ошибке = MsgBox(ErrMsg & "(" & Err.Number.ToString & ")", MsgBoxStyle.RetryCancel)
    End Function

    ''' <summary>
    ''' Packs a window handle and spid into one Integer as handle*100 + spid, computed in Long so
    ''' the product cannot overflow. Handle 1234 with spid 57 gives 123457. When the sum passes
    ''' Integer.MaxValue, only its last nine decimal digits are kept: handle 25000000 with spid 55
    ''' gives 2500000055, which becomes 500000055. The two-digit slot keeps spid separate from the
    ''' handle only while spid is below 100.
    ''' </summary>
    Public Function Form_spid(ByVal handle As Integer) As Integer
        Dim result_int32 As Integer
        Dim result_int64 As Long
        Dim result_string As String

        result_int64 = handle
        result_int64 = (result_int64 * 100) + spid
        If result_int64 > 2147483647 Then
            ' Right turns the Long into its decimal string, and nine digits always fit in an
            ' Integer.
            result_string = Microsoft.VisualBasic.Right(result_int64, 9)
            result_int32 = CInt(result_string)
        Else
            result_int32 = CInt(result_int64)
        End If
        Form_spid = result_int32

    End Function

    ''' <summary>
    ''' Returns the row count reported by ExecuteNonQuery, which is -1 for statements that report
    ''' none. Any error leaves result at 0, so 0 can also mean failure. The Try block catches
    ''' everything, so Dispose always runs.
    ''' </summary>
    Public Function Cmd_ExecuteNonQuery(ByVal strSQL As String) As Integer
        Dim cmd As New System.Data.SqlClient.SqlCommand(strSQL, cnn)
        Dim result As Integer

        With cmd
            .CommandTimeout = 300
            Try
                result = .ExecuteNonQuery
            Catch
            End Try
            .Dispose()
        End With
        Cmd_ExecuteNonQuery = result
    End Function

    ''' <summary>
    ''' The first column of the first row as Integer; 0 when there is no row, the value is NULL or the
    ''' query fails (any error is swallowed, as in Cmd_ExecuteNonQuery). The timeout is 300 s.
    ''' </summary>
    Public Function Запрос_Integer(ByVal strSQL As String) As Integer
        Dim cmd As New System.Data.SqlClient.SqlCommand(strSQL, cnn)
        Dim result As Object = Nothing

        With cmd
            .CommandTimeout = 300
            Try
                result = .ExecuteScalar
            Catch
            End Try
            .Dispose()
        End With
        ' No row gives Nothing and a NULL value gives DBNull; both are mapped to 0 so that CInt is
        ' never handed either one.
        If result Is Nothing OrElse Convert.IsDBNull(result) Then Return 0
        Запрос_Integer = CInt(result)
    End Function

    ''' <summary>
    ''' Runs strSQL and hands its first result set back in DataSource as a new DataTable. DataSource is
    ''' ByRef, so a control's DataSource property passed here is bound when the call returns. The
    ''' timeout is 3000 s.
    ''' </summary>
    Public Sub Заполнить_DataSource(ByRef DataSource As Object, ByVal strSQL As String)
        Dim table As New DataTable
        Using adapter As New SqlDataAdapter(strSQL, cnn)
            adapter.SelectCommand.CommandTimeout = 3000
            ' Unlike the scalar helpers, errors raised by Fill reach the caller.
            adapter.Fill(table)
        End Using
        DataSource = table
    End Sub

    Public Function SafeCastString(ByVal value As Object, Optional ByVal defaultValue As String = Nothing) As String
        If Convert.IsDBNull(value) Then
            Return defaultValue
        End If
        Return CStr(value)
    End Function

    ''' <summary>
    ''' Returns an open reader that the caller owns and must close to free cnn. Errors from
    ''' ExecuteReader reach the caller.
    ''' </summary>
    Public Function Заполнить_Reader(ByVal strSQL As String) As SqlDataReader
        Dim cmd As New SqlCommand(strSQL, cnn)
        Dim reader As SqlDataReader

        With cmd
            .CommandTimeout = 3000
            reader = .ExecuteReader
            .Dispose()
        End With
        Заполнить_Reader = reader
    End Function

    ''' <summary>
    ''' Fills the client area with a horizontal gradient, from Market_Green_Color at the left to
    ''' Snow at the right, using the Graphics of a Paint event. It returns the client width.
    ''' </summary>
    Public Function Градиент_в_форме(ByVal f As System.Windows.Forms.Form, ByVal e As System.Windows.Forms.PaintEventArgs) As Integer
        Dim gradientBrush As Drawing2D.LinearGradientBrush

        Градиент_в_форме = f.ClientRectangle.Width
        ' The LinearGradientBrush constructor throws on a rectangle with zero width or height, so
        ' a minimised or collapsed form is skipped.
        If Not (f.ClientRectangle.Width = 0 Or f.ClientRectangle.Height = 0) Then
            gradientBrush = New Drawing2D.LinearGradientBrush(f.ClientRectangle, Market_Green_Color, Color.Snow, Drawing2D.LinearGradientMode.Horizontal)
            e.Graphics.FillRectangle(gradientBrush, f.ClientRectangle)
            gradientBrush.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Decides whether the current user may perform func on the reference table named table. The
    ''' first query counts grants for the user returned by dbo.Пользователь(), under the
    ''' 'Справочники' kind, whose column named func equals 1. Any such grant allows access.
    ''' </summary>
    Public Function Права_доступа_к_справочникам(ByVal table As String, ByVal func As String, ByVal flag_msg As Boolean) As Boolean
        Dim count As Integer
        Dim strSQL As String = "SELECT COUNT([Права доступа].[Код записи])"
        strSQL &= " FROM [Права доступа] WITH (NOLOCK)"
        strSQL &= " INNER JOIN [Виды прав доступа] WITH (NOLOCK) ON [Права доступа].[Код вида прав доступа] = [Виды прав доступа].[Код вида прав доступа]"
        strSQL &= " INNER JOIN [Служебные таблицы] WITH (NOLOCK) ON [Права доступа].[Код права доступа] = [Служебные таблицы].[Код таблицы] "
        strSQL &= " WHERE [Права доступа].[Имя пользователя] = dbo.Пользователь()"
        strSQL &= " AND [Виды прав доступа].[Наименование вида прав доступа]='Справочники'"
        ' Single quotes in table are doubled so the name stays inside the string literal. Closing
        ' brackets in func are doubled because func is inserted as a column name.
        strSQL &= " AND [Служебные таблицы].[Название таблицы]='" & Replace(table, "'", "''") & "'"
        strSQL &= " AND [Права доступа].[" & Replace(func, "]", "]]") & "]=1"
        count = Запрос_Integer(strSQL)
        If count <> 0 Then
            Права_доступа_к_справочникам = True
        Else
            ' When there is no grant, the table's [Назначение прав доступа] value decides. A value
            ' of 0, a NULL or a table that is not listed all read as 0 through Запрос_Integer, and
            ' all leave the table open. Any other value denies access and shows a warning when
            ' flag_msg is set.
            strSQL = "SELECT [Назначение прав доступа]"
            strSQL &= " FROM [Служебные таблицы] WITH (NOLOCK)"
            strSQL &= " WHERE [Название таблицы]='" & Replace(table, "'", "''") & "'"
            count = Запрос_Integer(strSQL)
            If count = 0 Then
                Права_доступа_к_справочникам = True
            Else
                Права_доступа_к_справочникам = False
                If flag_msg Then
                    MsgBox("Отсутствуют права доступа. Обратитесь к администратору.", MsgBoxStyle.Exclamation, "Внимание")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a boxed Boolean. It is True only when the connection string's User ID, trimmed and
    ''' compared without case, equals "service". A connection string with integrated security has no
    ''' User ID and gives False. A null connection or an empty connection string throws.
    ''' </summary>
    Public Function IsConnectionFromService(ByVal cnn As SqlConnection) As Object
        If cnn Is Nothing Then
            Throw New ArgumentNullException("cnn")
        End If
        If String.IsNullOrEmpty(cnn.ConnectionString) Then
            Throw New ArgumentException("cnn имеет пустой ConnectionString")
        End If
        Dim builder As New SqlConnectionStringBuilder(cnn.ConnectionString)
        Return Not (String.IsNullOrEmpty(builder.UserID) OrElse String.Compare(builder.UserID.Trim(), "service", True) <> 0)
    End Function

#End Region

#Region "Фильтр пользователя"

    ''' <summary>
    ''' These filter routines pass their values as parameters and let SQL errors reach the caller,
    ''' unlike the text-command helpers above. When no row comes back, CInt(Nothing) returns 0, but
    ''' a NULL value would make CInt throw.
    ''' </summary>
    Public Function ФильтрКоличествоЗаписей(ByVal spid As Integer) As Integer
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "ФильтрКоличествоЗаписей"
            cmd.Parameters.AddWithValue("@spid", spid)
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Reads at most one row for the given process and analytic code and returns Nothing when there
    ''' is none. Наименование, Значение1 and Значение2 may be NULL and become the SafeCastString
    ''' default. Знак, the code columns and Ограничения must be non-null, or their casts throw.
    ''' </summary>
    Public Function ФильтрАналитикаПолучитьЗначения(ByVal spid As Integer, ByVal кодАналитики As Integer) As ФильтрАналитикаЗначения
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "RS_ФильтрЗначенияАналитики"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.Parameters.AddWithValue("@Код_аналитики", кодАналитики)
            Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If reader.Read() Then
                    Return New ФильтрАналитикаЗначения(CInt(reader("Код записи")), spid, кодАналитики, CInt(reader("Код")),
                        SafeCastString(reader("Наименование")), CStr(reader("Знак")), SafeCastString(reader("Значение1")),
                        SafeCastString(reader("Значение2")), CInt(reader("Код стадии выполнения заказа")), CBool(reader("Ограничения")))
                End If
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' All four overloads call the same procedure, each adding a different set of parameters; the
    ''' parameters an overload leaves out are not added to the command. The second and third
    ''' overloads differ only in the type of their third argument: a String name or an Integer code.
    ''' </summary>
    Public Sub ФильтрДобавление(ByVal spid As Integer, ByVal кодАналитики As Integer, ByVal наименование As String)
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "Фильтр_Добавление_записи"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.Parameters.AddWithValue("@Код_аналитики", кодАналитики)
            cmd.Parameters.AddWithValue("@Наименование", наименование)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub ФильтрДобавление(ByVal spid As Integer, ByVal кодАналитики As Integer, ByVal наименование As String, ByVal знак As String)
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "Фильтр_Добавление_записи"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.Parameters.AddWithValue("@Код_аналитики", кодАналитики)
            cmd.Parameters.AddWithValue("@Наименование", наименование)
            cmd.Parameters.AddWithValue("@Знак", знак)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub ФильтрДобавление(ByVal spid As Integer, ByVal кодАналитики As Integer, ByVal код As Integer, ByVal знак As String)
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "Фильтр_Добавление_записи"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.Parameters.AddWithValue("@Код_аналитики", кодАналитики)
            cmd.Parameters.AddWithValue("@Код", код)
            cmd.Parameters.AddWithValue("@Знак", знак)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Variant that sends a sign and two string values, with no name and no code.
    ''' </summary>
    Public Sub ФильтрДобавление(ByVal spid As Integer, ByVal кодАналитики As Integer, ByVal знак As String, ByVal значение1 As String, ByVal значение2 As String)
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "Фильтр_Добавление_записи"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.Parameters.AddWithValue("@Код_аналитики", кодАналитики)
            cmd.Parameters.AddWithValue("@Знак", знак)
            cmd.Parameters.AddWithValue("@Значение1", значение1)
            cmd.Parameters.AddWithValue("@Значение2", значение2)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub ФильтрУдаление(ByVal spid As Integer)
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "Удаление_фильтра"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub ФильтрУдаление(ByVal spid As Integer, ByVal кодАналитики As Integer)
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "Удаление_фильтра"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.Parameters.AddWithValue("@Код_аналитики", кодАналитики)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Read-only record of one filter row, built by ФильтрАналитикаПолучитьЗначения. КодПроцесса
    ''' holds the spid passed to that call rather than a column of the row. The string properties
    ''' may be Nothing where the column was NULL.
    ''' </summary>
    Public Class ФильтрАналитикаЗначения
        Public Sub New(кодЗаписи As Integer, кодПроцесса As Integer, кодАналитики As Integer, код As Integer, наименование As String,
            знак As String, значение1 As String, значение2 As String, кодСтадииВыполненияЗаказа As Integer, ограничения As Boolean)
            Me.кодЗаписиValue = кодЗаписи
            Me.кодПроцессаValue = кодПроцесса
            Me.кодАналитикиValue = кодАналитики
            Me.кодValue = код
            Me.наименованиеValue = наименование
            Me.знакValue = знак
            Me.значение1Value = значение1
            Me.значение2Value = значение2
            Me.кодСтадииВыполненияЗаказаValue = кодСтадииВыполненияЗаказа
            Me.ограниченияValue = ограничения
        End Sub

        Public ReadOnly Property КодЗаписи As Integer
            Get
                Return Me.кодЗаписиValue
            End Get
        End Property

        Public ReadOnly Property КодПроцесса As Integer
            Get
                Return Me.кодПроцессаValue
            End Get
        End Property

        Public ReadOnly Property КодАналитики As Integer
            Get
                Return Me.кодАналитикиValue
            End Get
        End Property

        Public ReadOnly Property Код As Integer
            Get
                Return Me.кодValue
            End Get
        End Property

        Public ReadOnly Property Наименование As String
            Get
                Return Me.наименованиеValue
            End Get
        End Property

        Public ReadOnly Property Знак As String
            Get
                Return Me.знакValue
            End Get
        End Property

        Public ReadOnly Property Значение1 As String
            Get
                Return Me.значение1Value
            End Get
        End Property

        Public ReadOnly Property Значение2 As String
            Get
                Return Me.значение2Value
            End Get
        End Property

        Public ReadOnly Property КодСтадииВыполненияЗаказа As Integer
            Get
                Return Me.кодСтадииВыполненияЗаказаValue
            End Get
        End Property

        Public ReadOnly Property Ограничения As Boolean
            Get
                Return Me.ограниченияValue
            End Get
        End Property

        Private ReadOnly кодЗаписиValue As Integer
        Private ReadOnly кодПроцессаValue As Integer
        Private ReadOnly кодАналитикиValue As Integer
        Private ReadOnly кодValue As Integer
        Private ReadOnly наименованиеValue As String
        Private ReadOnly знакValue As String
        Private ReadOnly значение1Value As String
        Private ReadOnly значение2Value As String
        Private ReadOnly кодСтадииВыполненияЗаказаValue As Integer
        Private ReadOnly ограниченияValue As Boolean
    End Class
#End Region

End Module
