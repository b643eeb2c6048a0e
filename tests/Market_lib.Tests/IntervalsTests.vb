''' <summary>
''' Интервалы_дат as the filter dialog opens it: over a form whose НачальнаяДата and КонечнаяДата are
''' date editors. Choosing a "current" period writes its first and last day into both fields.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class IntervalsTests

    Private Shared Function Monday(ByVal d As Date) As Date
        Do While d.DayOfWeek <> DayOfWeek.Monday
            d = d.AddDays(-1)
        Loop
        Return d
    End Function

    <TestCase("день"), TestCase("неделя"), TestCase("декада"), TestCase("месяц"), TestCase("квартал"), TestCase("год")>
    Public Sub CurrentPeriodFillsTheCallersDates(ByVal preset As String)
        Dim today As Date = Now.Date
        Dim decadeStart As New Date(today.Year, today.Month, If(today.Day <= 10, 1, If(today.Day <= 20, 11, 21)))
        Dim expected As Date() = Nothing
        Select Case preset
            Case "день" : expected = {today, today}
            Case "неделя" : expected = {Monday(today), Monday(today).AddDays(6)}
            Case "декада" : expected = {decadeStart, If(decadeStart.Day = 21, New Date(today.Year, today.Month, Date.DaysInMonth(today.Year, today.Month)), decadeStart.AddDays(9))}
            Case "месяц" : expected = {New Date(today.Year, today.Month, 1), today}
            Case "квартал" : expected = {New Date(today.Year, ((today.Month - 1) \ 3) * 3 + 1, 1), today}
            Case "год" : expected = {New Date(today.Year, 1, 1), today}
        End Select

        Using host As New Form
            Dim start As New C1.Win.C1Input.C1DateEdit With {.Name = "НачальнаяДата", .Location = New Drawing.Point(10, 10)}
            Dim finish As New C1.Win.C1Input.C1DateEdit With {.Name = "КонечнаяДата", .Location = New Drawing.Point(100, 10)}
            host.Controls.Add(start)
            host.Controls.Add(finish)
            host.Show()
            ' A range that starts after today keeps its end on opening.
            start.Text = today.AddDays(5).ToShortDateString()
            finish.Text = today.AddDays(10).ToShortDateString()
            Using dlg As New Market_lib.Интервалы_дат(host)
                dlg.Show(host)
                Assert.AreEqual(today.AddDays(10), CDate(finish.Text), "end kept")
                ' The pointer moving from the dialog onto its calendar keeps it open.
                For Each p In {dlg.PointToScreen(New Drawing.Point(100, 20)), dlg.Controls.Find("КонечнаяДата", True)(0).PointToScreen(New Drawing.Point(30, 30))}
                    Cursor.Position = p
                    For i = 1 To 10
                        Threading.Thread.Sleep(20)
                        Application.DoEvents()
                    Next
                Next
                Assert.IsTrue(dlg.Visible, "open")
                ' Nor does it close with the pointer on the list of previous days, dropped by the first click
                ' (pressed and released as Mono gives it; the list is still empty until it opens).
                Dim days = CType(dlg.Controls.Find("дни", True)(0), C1.Win.C1List.C1Combo)
                For Each m In {"OnMouseDown", "OnMouseUp"}
                    GetType(Control).GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(days, {New MouseEventArgs(MouseButtons.Left, 1, 10, 5, 0)})
                Next
                Cursor.Position = days.PointToScreen(New Drawing.Point(30, days.Height + 40))
                For i = 1 To 10
                    Threading.Thread.Sleep(20)
                    Application.DoEvents()
                Next
                Assert.IsTrue(days.DroppedDown AndAlso days.ListCount = 10, "dropped down")
                Assert.IsTrue(dlg.Visible, "open over the list")
                days.DroppedDown = False
                CType(dlg.Controls.Find(preset, True)(0), RadioButton).Checked = True
                Application.DoEvents()
            End Using
            Assert.AreEqual(expected(0), CDate(start.Text), "start")
            Assert.AreEqual(expected(1), CDate(finish.Text), "end")
        End Using
    End Sub

End Class
