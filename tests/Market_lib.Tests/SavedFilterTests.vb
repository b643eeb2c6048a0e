''' <summary>
''' Saved filters of Работа_с_фильтром opened as MapMarket opens it for its partner list, on the
''' database server stand-in: the conditions the user writes (stored for the session, so that the
''' partner list procedure honours them), saving them under a name and loading them back by choosing
''' it, and the saved-filters editor (Работа_с_таблицей) the dialog opens. Its modal windows and
''' message boxes are answered from a timer.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SavedFilterTests
    Const ClientForm As String = "MapMarket.Список партнеров"
    Private server As MapMarket.Tests.ServerFixture
    Private db As GaldaTix.Internal.MarketDB

    <OneTimeSetUp>
    Public Sub Start()
        server = MapMarket.Tests.ServerFixture.Start(
            "INSERT INTO Партнеры ([Код партнера], [Наименование партнера], Адрес, longitude, latitude) VALUES (1, N'Альфа', N'Невский 1', 30.1, 59.9), (2, N'Бета', N'Лиговский 5', 30.2, 59.8);" &
            "INSERT INTO Аналитики VALUES (16, N'По адресу', N'Партнеры', N'Контекст', N'Адрес', NULL); INSERT INTO [Аналитики в формах] VALUES (N'" & ClientForm & "', 16), (N'" & ClientForm & "', 8);")
        db = server.OpenMarketDB()
    End Sub

    <OneTimeTearDown>
    Public Sub [Stop]()
        If db IsNot Nothing Then db.Dispose()
        If server IsNot Nothing Then server.Dispose()
    End Sub

    Private Function Scalar(ByVal sql As String) As Object
        Using cmd As New SqlCommand(sql, db.Connection)
            cmd.Parameters.AddWithValue("@form", ClientForm)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function Partners(ByVal spid As Integer) As String
        Dim result As New Collections.Generic.List(Of String)
        Using cmd As New SqlCommand("RS_Список_партнеров_для_карты", db.Connection)
            cmd.CommandType = Data.CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@spid", spid)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(CStr(rdr("Код партнера")))
                End While
            End Using
        End Using
        Return String.Join(" ", result)
    End Function

    Private Shared Function Find(Of T As Control)(ByVal f As Control, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>The filter dialog for the partner list, shown on the session's spid.</summary>
    Private Function OpenDialog(ByVal owner As Form) As Market_lib.Работа_с_фильтром
        Dim dlg As New Market_lib.Работа_с_фильтром(owner, db.Connection, db.Spid)
        dlg.myfilter.Наименование_формы = ClientForm
        dlg.myfilter.spid = db.Spid
        dlg.myfilter.Сохраненный_фильтр = String.Empty
        dlg.Show()
        Return dlg
    End Function

    ''' <summary>
    ''' Gives the window of type T to act once it is open, and answers message boxes with Yes (from a
    ''' second timer: a timer does not tick again while its handler waits in a modal box).
    ''' </summary>
    Private Shared Function Answer(Of T As Form)(ByVal act As Action(Of T)) As ComponentModel.Container
        Dim boxType = GetType(MessageBox).GetNestedType("MessageBoxForm", Reflection.BindingFlags.NonPublic)
        Dim timers As New ComponentModel.Container
        Dim forms As New Windows.Forms.Timer With {.Interval = 100}, boxes As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler forms.Tick,
            Sub()
                Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                If f Is Nothing Then Return
                forms.Stop()
                act(f)
            End Sub
        AddHandler boxes.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.GetType() Is boxType).ToList()
                    f.DialogResult = DialogResult.Yes
                Next
            End Sub
        timers.Add(forms)
        timers.Add(boxes)
        forms.Start()
        boxes.Start()
        Return timers
    End Function

    <Test, Timeout(60000)>
    Public Sub SavedFilterIsRestoredByItsCode()
        Using owner As New Form, dlg = OpenDialog(owner)
            Dim saved = Find(Of C1.Win.C1List.C1Combo)(dlg, "Сохраненные_фильтры")
            saved.Text = "по умолчанию"
            Dim tree = Find(Of C1FlexGrid)(dlg, "Дерево")
            tree.Row = tree.FindRow("По партнерам", 0, 0, False, True, False)
            Dim list = Find(Of C1FlexGrid)(dlg, "Список")
            list.Rows(list.FindRow("Бета", 1, 1, False, True, False)).Selected = True
            ' The current filter names the partner chosen (under its analytic), not its code.
            Assert.AreEqual("Бета", tree(2, 0))
            ' "Запись фильтра" on "по умолчанию" asks Новая_запись for the new filter's name.
            Using Answer(Of Market_lib.Новая_запись)(
                    Sub(f)
                        Find(Of TextBox)(f, "Наименование").Text = "Только Бета"
                        Find(Of Button)(f, "Запись_фильтра").PerformClick()
                    End Sub)
                Find(Of Button)(dlg, "Запись_фильтра").PerformClick()
            End Using
            Assert.AreEqual("Только Бета", saved.Text)
            ' The tree's cursor is left on the partner's code while saved filters are loaded.
            Dim codeRow = tree.FindRow("По коду-счетчику партнера", 0, 0, False, True, False)
            tree.Row = codeRow
            saved.Text = "по умолчанию"
            Assert.AreEqual("1 2", Partners(db.Spid))
            saved.Text = "Только Бета"
            Assert.AreEqual("2", Partners(db.Spid))
            ' A second condition (the partner's code), written, edited and deleted: each reaches the code, not the partner.
            ' Its row, the one the cursor was left on, is clicked again.
            Assert.AreEqual(codeRow, tree.FindRow("По коду-счетчику партнера", 0, 0, False, True, False))
            tree.Row = codeRow
            Dim value = Find(Of TextBox)(dlg, "Значение1")
            value.Text = "2"
            dlg.ValidateChildren()
            value.Text = "1"
            dlg.ValidateChildren()
            Assert.AreEqual("", Partners(db.Spid))
            ' Delete in the number box edits its text and leaves the condition.
            dlg.ActiveControl = value
            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dlg, {New KeyEventArgs(Keys.Delete)})
            Assert.AreEqual("", Partners(db.Spid))
            dlg.Delete_filter()
            Assert.AreEqual("2", Partners(db.Spid))
            ' A text condition: "не содержит" and "равно" are honoured, not taken for "содержит".
            tree.Row = tree.FindRow("По адресу", 0, 0, False, True, False)
            Dim text = Find(Of TextBox)(dlg, "Значение"), sign = Find(Of C1.Win.C1List.C1Combo)(dlg, "Знак")
            text.Text = "Невский"
            sign.Text = "не содержит"
            Assert.AreEqual("2", Partners(db.Spid))
            text.Text = "Лиговский"
            sign.Text = "равно"
            Assert.AreEqual("", Partners(db.Spid))
            ' Saved over "Только Бета" (asked first), the filter brings back the conditions now set.
            Using Answer(Of Market_lib.Новая_запись)(Sub(f) f.Close())
                Find(Of Button)(dlg, "Запись_фильтра").PerformClick()
            End Using
            saved.Text = "по умолчанию"
            saved.Text = "Только Бета"
            Assert.AreEqual("", Partners(db.Spid))
            dlg.Close()
            Assert.AreEqual(Scalar("SELECT [Код фильтра в форме] FROM Фильтр_в_формах WHERE [Наименование фильтра] = N'Только Бета'"), dlg.CodFilter)
        End Using
        ' Opened again, a text condition «кроме выделенных» shows its row marked: marking another adds to it.
        For Each name In {"Альфа", "Бета"}
            Using owner As New Form, dlg = OpenDialog(owner)
                If name = "Альфа" Then Find(Of Button)(dlg, "Удалить").PerformClick()
                Dim tree = Find(Of C1FlexGrid)(dlg, "Дерево"), list = Find(Of C1FlexGrid)(dlg, "Список")
                tree.Row = tree.FindRow("По наименованию партнера", 0, 0, False, True, False)
                Assert.AreEqual(name = "Бета", list.Rows(list.FindRow("Альфа", 1, 0, False, True, False)).Selected)
                list.Rows(list.FindRow(name, 1, 0, False, True, False)).Selected = True
                Find(Of C1.Win.C1List.C1Combo)(dlg, "Знак").Text = "кроме выделенных"
            End Using
        Next
        Assert.AreEqual("", Partners(db.Spid))
        ' The date intervals closed with no period chosen leave a date condition unwritten.
        Using owner As New Form, dlg = OpenDialog(owner)
            Dim tree = Find(Of C1FlexGrid)(dlg, "Дерево")
            tree.Row = tree.FindRow("По дате документа", 0, 0, False, True, False)
            Using Answer(Of Market_lib.Интервалы_дат)(Sub(f) f.Close())
                Find(Of Button)(dlg, "Работа_с_интервалами_дат").PerformClick()
            End Using
            Assert.AreEqual(0, Scalar("SELECT COUNT(*) FROM Фильтр WHERE [Код аналитики] = 8"))
        End Using
    End Sub

    <Test, Timeout(60000)>
    Public Sub SavedFiltersAreRenamedAndDeletedInTheEditor()
        Scalar("INSERT INTO Фильтр_в_формах ([Наименование формы], [Наименование фильтра], [Имя пользователя]) VALUES (@form, N'Старый', dbo.Пользователь()), (@form, N'Лишний', dbo.Пользователь())")
        Dim revalidated As Boolean
        Using owner As New Form, dlg = OpenDialog(owner)
            Using Answer(Of Market_lib.Работа_с_таблицей)(
                    Sub(f)
                        ' Rename one (committed when the name box is validated; validated again, as Mono does on
                        ' closing, the new name is not a duplicate of itself), then delete the other.
                        Dim grid = Find(Of C1FlexGrid)(f, "Список")
                        grid.Row = grid.FindRow("Старый", 1, 1, False, True, False)
                        Find(Of TextBox)(f, "Наименование").Text = "Новый"
                        f.ValidateChildren()
                        revalidated = f.ValidateChildren()
                        grid.Row = grid.FindRow("Лишний", 1, 1, False, True, False)
                        Find(Of Button)(f, "Удалить").PerformClick()
                        Find(Of Button)(f, "Выход").PerformClick()
                    End Sub)
                Find(Of Button)(dlg, "Работа_с_сохраненными_фильтрами").PerformClick()
            End Using
            Dim names = CType(Find(Of C1.Win.C1List.C1Combo)(dlg, "Сохраненные_фильтры").DataSource, Data.DataTable).Rows.Cast(Of Data.DataRow)().Select(Function(r) CStr(r("Наименование")))
            Assert.That(names, Has.Member("Новый").And.No.Member("Старый").And.No.Member("Лишний"))
            Assert.IsTrue(revalidated)
        End Using
    End Sub

End Class
