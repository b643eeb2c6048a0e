Imports System.Data.SqlClient
Imports C1.Win.C1FlexGrid

''' <summary>
''' Работа_с_фильтром opened as MapMarket opens it for its partner list, on the database server
''' stand-in: the user picks an analytic in the tree and a value in the list, and the condition is
''' stored for the session, so that the partner list procedure honours it.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class FilterDialogTests
    Const ClientForm As String = "MapMarket.Список партнеров"
    Private server As MapMarket.Tests.ServerFixture
    Private db As GaldaTix.Internal.MarketDB

    <OneTimeSetUp>
    Public Sub Start()
        server = MapMarket.Tests.ServerFixture.Start(
            "INSERT INTO Партнеры ([Код партнера], [Наименование партнера], longitude, latitude) VALUES (1, N'Альфа', 30.1, 59.9), (2, N'Бета', 30.2, 59.8);")
        db = server.OpenMarketDB()
    End Sub

    <OneTimeTearDown>
    Public Sub [Stop]()
        If db IsNot Nothing Then db.Dispose()
        If server IsNot Nothing Then server.Dispose()
    End Sub

    Private Function Partners(ByVal spid As Integer) As Collections.Generic.List(Of Integer)
        Dim result As New Collections.Generic.List(Of Integer)
        Using cmd As New SqlCommand("RS_Список_партнеров_для_карты", db.Connection)
            cmd.CommandType = Data.CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@spid", spid)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(CInt(rdr("Код партнера")))
                End While
            End Using
        End Using
        Return result
    End Function

    <Test>
    Public Sub ChosenPartnerIsStoredAndRestrictsThePartnerList()
        Dim spid As Integer = db.Spid
        CollectionAssert.AreEquivalent({1, 2}, Partners(spid))
        Using owner As New Form, dlg As New Market_lib.Работа_с_фильтром(owner, db.Connection, spid)
            dlg.myfilter.Наименование_формы = ClientForm
            dlg.myfilter.spid = spid
            dlg.myfilter.Сохраненный_фильтр = String.Empty
            dlg.Show()
            Dim tree = CType(dlg.Controls.Find("Дерево", True)(0), C1FlexGrid)
            tree.Row = tree.FindRow("По партнерам", 0, 0, False, True, False)
            Dim list = CType(dlg.Controls.Find("Список", True)(0), C1FlexGrid)
            list.Rows(list.FindRow("Бета", 1, 1, False, True, False)).Selected = True
            dlg.Close()
        End Using

        CollectionAssert.AreEqual({2}, Partners(spid))
    End Sub

End Class
