''' <summary>
''' One test per job of the Videos window on both data paths (MaAccess: "DSN:...", ODBC: a plain
''' path), then the rules they rest on. Data: the sample videos V001..V006, the video T002A and the
''' contacts C0002:0 and C0001:1; each test starts from and leaves an empty store.
''' </summary>
Public Class VideosTests
    Implements IDisposable

    ''' <summary>
    ''' Each test starts by clearing the store, so rows left by an earlier test cannot clash with
    ''' the sample Tag IDs.
    ''' </summary>
    Public Sub New()
        Host.ResetStore()
    End Sub

    ''' <summary>
    ''' xUnit disposes the test class after each test, so the store is cleared even when an
    ''' assertion failed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.ResetStore()
    End Sub

    ''' <summary>
    ''' The yyyy-MM-dd format matches both the dates in the window rows and DATE_FORMAT '%Y-%m-%d'.
    ''' For example, Day(3) is three days after today.
    ''' </summary>
    Private Shared Function Day(ByVal Days As Integer) As String
        Return Today.AddDays(Days).ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Each InlineData runs the test once more, once for each data path.
    ''' </summary>
    <Theory, InlineData(Host.ComPath), InlineData(Host.OdbcPath)>
    Public Sub CreateGenreField(ByVal DbPath As String)
        ' Removing both the table and the definition means the field is really missing, so the
        ' menu offers creating it ("1|0").
        Host.Sql("DROP TABLE IF EXISTS C_Genre")
        Host.Sql("DELETE FROM DetailDefs WHERE Description='Genre'")
        Dim H As New Host(DbPath)
        Assert.Equal("1|0", H.MenuState(Host.InstallUdf))

        H.Run(Host.InstallUdf)

        Assert.Equal({"User Defined Field (UDF) for Genre is created!"}, H.Seen)
        Assert.Equal(1, CInt(Host.Sql("SELECT COUNT(*) FROM DetailDefs WHERE Client_Type=512 AND Code_Id=0 AND Description='Genre'")))
        ' Creating the field adds its definition but no genre values.
        Assert.Equal(0, CInt(Host.Sql("SELECT COUNT(*) FROM C_Genre")))
        Assert.Equal("0|0", H.MenuState(Host.InstallUdf))
    End Sub

    <Theory, InlineData(Host.ComPath), InlineData(Host.OdbcPath)>
    Public Sub InitializeAndUninitialize(ByVal DbPath As String)
        Dim H As New Host(DbPath)
        H.Run(Host.InstallData)

        Assert.Equal({"Initialized data has been installed successfully."}, H.Seen)
        ' Columns 0 to 5 are the listing, 6 is the status, 7 and 8 are the check-out and due days
        ' ("N/A" while checked in), and 10 is the Tag ID.
        Assert.Equal(6, H.BP.Rows.Count)
        Assert.Equal({"The Harbor Lights", "M. Alder", "2024", "PG-13", "Drama", "New Release", "IN", "N/A", "N/A", "N/A", "V001"}, H.Row("V001"))
        Assert.Equal("0|0", H.MenuState(Host.InstallData))

        H.Run(Host.UninstallData)

        ' Seen(0) still holds the install message.
        Assert.Equal("Data has been successfully removed from 3rd party tables.", H.Seen(1))
        Assert.Empty(H.BP.Rows)
        Assert.Equal(0, CInt(Host.Sql("SELECT COUNT(*) FROM Custom_Independent WHERE App_Id LIKE 'PELRAVEL_BPViewPlugins_%'")))
        Assert.Equal("1|0", H.MenuState(Host.InstallData))
    End Sub

    <Theory, InlineData(Host.ComPath), InlineData(Host.OdbcPath)>
    Public Sub ShowAllOffListsTheCurrentContactsRentals(ByVal DbPath As String)
        ' Initialized installs the sample data, switches to the whole catalogue and clears Seen.
        Dim H = Host.Initialized(DbPath)
        H.Rec.SetCurrent("C0002", 0)
        H.SelectVideo("V002")
        H.Answers.Enqueue(H.Rent(2))
        ' Rent adds the price and due texts to Seen, so Seen holds two entries from here on.
        H.Run(Host.CheckInOut)

        ' ShowAll toggles to the current contact's history, which holds only the video just
        ' rented.
        H.Run(Host.ShowAll)
        Try
            Assert.Equal(1, H.BP.Rows.Count)
            ' Column 6 shows OUT, column 7 the check-out day (today), column 8 the due day (two
            ' days later), column 9 is empty, and column 10 holds V002.
            Assert.Equal({"OUT", Day(0), Day(2), "", "V002"}, H.Row("V002").Skip(6).ToArray())
            H.Rec.SetCurrent("C0001", 1)
            ' RowChanged lists again for the new current record. C0001:1 has rented nothing.
            H.Run(Host.RowChanged)
            Assert.Empty(H.BP.Rows)
            H.Rec.SetCurrent("C0002", 0)
            H.Run(Host.RowChanged)
            Assert.Equal(1, H.BP.Rows.Count)
            ' Adding is for the whole catalogue only: no dialog opens.
            H.Run(Host.AddVideo)
            ' No dialog and no message box were added, so Seen still holds just the two rental
            ' texts.
            Assert.Equal(2, H.Seen.Count)
        Finally
            ' The display mode is a global. Toggling back in Finally keeps it on the whole
            ' catalogue for what follows, even when an assertion fails.
            H.Run(Host.ShowAll)
        End Try
        Assert.Equal(6, H.BP.Rows.Count)
        Assert.Equal("OUT", H.Row("V002")(6))
    End Sub

    <Theory, InlineData(Host.ComPath), InlineData(Host.OdbcPath)>
    Public Sub AddEditAndDeleteVideo(ByVal DbPath As String)
        Dim H = Host.Initialized(DbPath)
        ' All four answers go to one AddVideo dialog. A rejected OK leaves the form open, the
        ' message box is answered, and the next answer is filled in. The first three fail on the
        ' title, the duplicate V001 and the year 99999, and the fourth is accepted.
        H.Answers.Enqueue(Host.Fill("TagID", "T002A", "Title", ""))
        H.Answers.Enqueue(Host.Fill("TagID", "V001", "Title", "Copy"))
        H.Answers.Enqueue(Host.Fill("TagID", "T002A", "Title", "X", "Year", "99999"))
        H.Answers.Enqueue(Host.Fill("TagID", "T002A", "Title", "Test Tape", "Year", "2001", "Genre", "Drama"))
        H.Run(Host.AddVideo)

        Assert.Equal({"Title is a mandatory field.", "Duplicate or missing Tag ID.", "Only numeric value is accepted in this field"}, H.Seen)
        ' Rating stays empty because insert mode preselects only the category, which comes out as
        ' New Release. The new video starts checked in.
        Assert.Equal({"Test Tape", "", "2001", "", "Drama", "New Release", "IN", "N/A", "N/A", "N/A", "T002A"}, H.Row("T002A"))
        Assert.Equal("Test Tape", Host.Sql("SELECT Name FROM Custom_Independent WHERE Custom_Id='T002A' AND Number2=1"))

        H.SelectVideo("T002A")
        H.Answers.Enqueue(Host.Fill("Title", "Test Tape 2", "Genre", "Sports"))
        ' Fill leaves TagID alone, since it is read-only when editing.
        H.Run(Host.EditVideo)
        Assert.Equal({"Test Tape 2", "Sports"}, {H.Row("T002A")(0), H.Row("T002A")(4)})
        Assert.Equal("Test Tape 2", Host.Sql("SELECT Name FROM Custom_Independent WHERE Custom_Id='T002A'"))

        H.Run(Host.DeleteVideo)
        ' The confirmation box is answered with OK, which goes ahead with the delete. It follows
        ' the three validation messages in Seen.
        Assert.Equal("Are you sure you want to permanently delete this video from the database?", H.Seen(3))
        Assert.Null(H.Row("T002A"))
        Assert.Equal(0, CInt(Host.Sql("SELECT COUNT(*) FROM Custom_Independent WHERE Custom_Id='T002A'")))
    End Sub

    <Theory, InlineData(Host.ComPath), InlineData(Host.OdbcPath)>
    Public Sub CheckOutAndCheckIn(ByVal DbPath As String)
        Dim H = Host.Initialized(DbPath)
        H.Rec.SetCurrent("C0002", 0)
        H.SelectVideo("V001")
        H.Answers.Enqueue(H.Rent(3))
        H.Run(Host.CheckInOut)

        ' New Release rented for 3 days costs $8.49. Seen(1) is the due text, which holds the due
        ' date.
        Assert.Equal("$8.49", H.Seen(0))
        Assert.Contains(Today.AddDays(3).ToShortDateString(), H.Seen(1))
        Assert.Equal("OUT", H.Row("V001")(6))
        ' An open rental has its due day in Date2 and no return date in Date3.
        Assert.Equal(Day(3), Host.Sql("SELECT DATE_FORMAT(Date2, '%Y-%m-%d') FROM Custom_Child WHERE Client_Id='C0002' AND Client_Number=0 AND Text1='V001' AND Date3 IS NULL"))
        Assert.StartsWith("Check Out V001 - The Harbor Lights (2024)" & vbCrLf & "3-Day Video Rental" & vbCrLf & "New Release - $8.49", Host.LastNote())

        ' The same video is now out to the current contact, so the command asks whether to check
        ' it in, and the OK answer does so.
        H.Run(Host.CheckInOut)

        Assert.Equal({"This video is already checked out to Customer # C0002-0." & vbCrLf & "Would you like to check it in?"}, H.Seen.Skip(2))
        Assert.Equal("IN", H.Row("V001")(6))
        ' Date3 is set to today on check-in.
        Assert.Equal(Day(0), Host.Sql("SELECT DATE_FORMAT(Date3, '%Y-%m-%d') FROM Custom_Child WHERE Text1='V001'"))
        Assert.Equal("Check In V001 - The Harbor Lights (2024)" & vbCrLf & "Returned on Time", Host.LastNote())
    End Sub

    ' A video due today is not late; one due yesterday is.
    <Theory, InlineData(Host.ComPath), InlineData(Host.OdbcPath)>
    Public Sub CheckInIsLateOnlyAfterTheDueDay(ByVal DbPath As String)
        Dim H = Host.Initialized(DbPath)
        H.Rec.SetCurrent("C0002", 0)
        For Each VideoId In {"V003", "V004"}
            H.SelectVideo(VideoId)
            H.Answers.Enqueue(H.Rent(1))
            H.Run(Host.CheckInOut)
        Next
        ' Moving the due dates back after renting makes V003 overdue by one day and puts V004 due
        ' today.
        Host.Sql("UPDATE Custom_Child SET Date2=? WHERE Text1='V003'", Today.AddDays(-1))
        Host.Sql("UPDATE Custom_Child SET Date2=? WHERE Text1='V004'", Today)
        H.Seen.Clear()

        H.SelectVideo("V003")
        H.Run(Host.CheckInOut)
        ' A late return adds two messages: the check-in question and then the late notice at
        ' Seen(1).
        Assert.Equal(2, H.Seen.Count)
        Assert.StartsWith("This video was due on " & Today.AddDays(-1).ToShortDateString(), H.Seen(1))
        Assert.EndsWith("Returned Late", Host.LastNote())

        H.SelectVideo("V004")
        H.Run(Host.CheckInOut)
        ' An on-time return adds only the check-in question, which brings the total from 2 to 3.
        Assert.Equal(3, H.Seen.Count)
        Assert.EndsWith("Returned on Time", Host.LastNote())
    End Sub

    <Fact>
    Public Sub MenuFollowsTheWindowState()
        ' MenuState returns the menu item's text after "id|". Before any data is installed, only
        ' InstallData reads "1|0".
        Dim H As New Host(Host.OdbcPath)
        Assert.Equal({"0|0", "0|0", "0|0", "1|0", "0|0", "0|0"}, _
            Array.ConvertAll({Host.CheckInOut, Host.ShowAll, Host.AddVideo, Host.InstallData, Host.UninstallData, Host.InstallUdf}, AddressOf H.MenuState))
        H.Run(Host.InstallData)
        ' After install, ShowAll reads "1|1" while the whole catalogue is listed. Check-out, edit
        ' and delete wait for a selected row.
        Assert.Equal({"0|0", "1|1", "1|0", "0|0", "0|0", "0|0", "1|0"}, _
            Array.ConvertAll({Host.CheckInOut, Host.ShowAll, Host.AddVideo, Host.EditVideo, Host.DeleteVideo, Host.InstallData, Host.UninstallData}, AddressOf H.MenuState))
        H.SelectVideo("V001")
        Assert.Equal({"1|0", "1|0", "1|0"}, Array.ConvertAll({Host.CheckInOut, Host.EditVideo, Host.DeleteVideo}, AddressOf H.MenuState))
        H.Run(Host.ShowAll)
        Try
            ' In the history view, Add and Edit are off and ShowAll loses its second 1.
            Assert.Equal({"0|0", "1|0", "0|0", "0|0"}, Array.ConvertAll({Host.CheckInOut, Host.ShowAll, Host.AddVideo, Host.EditVideo}, AddressOf H.MenuState))
        Finally
            H.Run(Host.ShowAll)
        End Try
        H.Run(Host.WindowClose)
        ' After WindowClose every item reads "0|0", including Setup.
        Assert.Equal({"0|0", "0|0", "0|0", "0|0"}, Array.ConvertAll({Host.CheckInOut, Host.InstallData, Host.InstallUdf, Host.Setup}, AddressOf H.MenuState))
        ' Without data access the window has no rows; opened again, it offers Setup again.
        Assert.False(New IWinData().ResetRow())
        ' Opening the window again reopens data access.
        H.Run(Host.WindowOpen)
        Assert.Equal("1|0", H.MenuState(Host.Setup))
    End Sub

    ' The price is the category's DayN price; an unknown category gives -1 and a message.
    <Theory, InlineData(Host.ComPath), InlineData(Host.OdbcPath)>
    Public Sub RentalCostByCategoryAndDays(ByVal DbPath As String)
        Dim H = Host.Initialized(DbPath)
        H.Rec.SetCurrent("C0002", 0)
        Dim Videos As New DataTable
        Videos.Columns.Add("Title") : Videos.Columns.Add("Category")
        Dim Prices As New List(Of String)
        ' Answering is needed because the unknown category shows a message box, which the host
        ' must answer for the constructor to return.
        H.Answering(Sub()
                        Dim Form As New frmRent(Videos.Rows.Add("X", "Classic"))
                        For Each Days In {1, 2, 3, 4, 5}
                            ' Setting SelectedItem raises SelectedIndexChanged, which recomputes
                            ' the price label for that many days.
                            DirectCast(Form.Controls("Days"), ComboBox).SelectedItem = Days
                            Prices.Add(Form.Controls("Price").Text)
                        Next
                        Prices.Add(New frmRent(Videos.Rows.Add("Y", "Unknown")).Controls("Price").Text)
                    End Sub)
        Assert.Equal({"$1.99", "$2.99", "$3.49", "$3.99", "$4.49", "$-1.00"}, Prices)
        Assert.Equal({"The selected price category is not defined in the database."}, H.Seen)

        ' A locale that writes decimals with a comma installs and reads the same prices.
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The data is reinstalled under de-DE, so installing and reading prices both run in a
        ' comma-decimal locale.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            H.Run(Host.UninstallData)
            H.Run(Host.InstallData)
            Prices.Clear()
            H.Answering(Sub()
                            Dim Form As New frmRent(Videos.Rows.Add("Z", "Classic"))
                            Prices.Add(Form.Controls("Price").Text)
                            DirectCast(Form.Controls("Days"), ComboBox).SelectedItem = 5
                            Prices.Add(Form.Controls("Price").Text)
                        End Sub)
        Finally
            ' The thread culture would otherwise carry over into later tests, so it is restored in
            ' Finally.
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        Assert.Equal({"$1,99", "$4,49"}, Prices)
    End Sub
End Class
