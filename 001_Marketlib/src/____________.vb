Public Class Новая_запись

    Public Таблица As String
    Public spid As Integer
    Public Наименование_формы As String
    Public Новый_Код As Integer
    Public Новое_Наименование As String

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
        AddHandler Запись_фильтра.Click, AddressOf Запись_фильтра_Click
    End Sub

    Private Sub Новая_запись_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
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

    Private Sub Наименование_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Наименование.KeyPress
        If Asc(e.KeyChar) = 13 Then Запись_фильтра.Focus()
    End Sub

End Class
