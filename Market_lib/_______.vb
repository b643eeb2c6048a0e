Imports System.Windows.Forms

Public Class Главная

    Dim m_GradientBrush As Drawing2D.LinearGradientBrush
    Dim m_rectangle As Rectangle
    Dim i As Integer

    ''' <summary>
    ''' Declared Shared, so every instance of this class uses the same connection.
    ''' </summary>
    Public Shared cnn As SqlClient.SqlConnection
    Dim Shared strSQL As String


    ''' <summary>
    ''' Also Shared, so it holds one value for the whole class.
    ''' </summary>
    Public Shared spid As Integer

End Class
