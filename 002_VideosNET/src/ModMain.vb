' Module that holds the shared globals and the command handlers linking the host's current record
' and BP window (g_MaxRec, g_MaxBP) to the video data layer in g_DataAccess. DLL_NAME, filled by
' GetAssemblyName, is the first argument of every BP window call, so it needs to be set before any
' handler runs. Each Exec_ handler changes the data layer first and only then mirrors the change
' in the window row, so a failed save leaves the window untouched. The window keeps the video
' status as "IN"/"OUT" text in column 7 and the video ID under field key 11. Check-in and
' check-out also add a history note to the current record.
Option Explicit On

Imports System.Runtime.InteropServices

Friend Module ModMain


    Public g_MaxApp As Interop.MaxWinLib.Application
    Public g_MaxRec As Interop.MaxWinLib.CurrentRecord
    Public g_MaxBP As Interop.MaxWinLib.BPWindow
    ''' <summary>
    ''' Executing assembly's simple name, set by GetAssemblyName; every g_MaxBP call in this module
    ''' passes it first.
    ''' </summary>
    Public DLL_NAME As String
    Public AssemblyPath As String

    Public g_DataMgr As DataAccessMgr
    Public g_DataAccess As IDataAccess  ' active data access layer
    ''' <summary>
    ''' DIS_FOLLOWING blocks add, edit and delete, and limits Exec_CheckInOut to check-ins followed
    ''' by a list refresh; DIS_FULL allows both rental directions.
    ''' </summary>
    Public g_DisplayMode As DisplayMode

    ''' <summary>
    ''' Sets DLL_NAME and AssemblyPath as side effects and returns the name, so one call initialises
    ''' both globals.
    ''' </summary>
    Public Function GetAssemblyName() As String
        DLL_NAME = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        AssemblyPath = System.Reflection.Assembly.GetExecutingAssembly.Location
        Return DLL_NAME
    End Function
    ''' <summary>
    ''' Gets the current row's bookmark and wraps it in a VariantWrapper so it is marshalled to the
    ''' COM call as a by-reference VARIANT, then reads the field with key 11; a nonzero return from
    ''' either call yields Nothing.
    ''' </summary>
    Public Function GetCurrentVideoId() As String
        ' Return the Video ID associated with the current record/tab
        Dim VariantBookmark As Object = Nothing
        Dim FieldValue As Object = Nothing
        Dim VideoId As String = Nothing
        Dim iRow As Integer
        If g_MaxBP.GetCurrentRow(DLL_NAME, VariantBookmark, iRow) = 0 Then
            VariantBookmark = New VariantWrapper(VariantBookmark)
            If g_MaxBP.GetFieldValueByKey(DLL_NAME, _
                                          VariantBookmark, _
                                          11, _
                                          FieldValue, _
                                          VideoId) Then
                Return Nothing
            End If
            ' Convert.ToString turns a null field into an empty string, so callers that test for
            ' Nothing only catch failed calls, not a blank ID.
            Return Convert.ToString(FieldValue)
        End If
        Return Nothing
    End Function

    ' Set the current Video ID "IN" or "OUT"
    Public Function SetCurrentVideoStatus(ByVal Status As VideoStatus) As Boolean
        Dim VarBkmrk As Object = Nothing
        Dim Value As String = Nothing
        Dim iRow As Integer
        ' BP window calls return 0 on success, so any nonzero result returns False; the row
        ' position iRow, not the bookmark, addresses status column 7.
        If g_MaxBP.GetCurrentRow(DLL_NAME, VarBkmrk, iRow) Then Return False
        Dim FieldValue As Object
        FieldValue = New VariantWrapper(GetVideoStatusName(Status))
        If g_MaxBP.SetFieldValueByPos(DLL_NAME, iRow, 7, FieldValue) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns -1 cast to VideoStatus when the row or field cannot be read; the value comes from
    ''' FieldValue, and StatusName is only the 64-space string passed as the fifth argument.
    ''' </summary>
    Public Function GetCurrentVideoStatus() As VideoStatus
        Dim VarBkmrk As Object = Nothing
        Dim StatusName As String
        Dim iRow As Integer
        Dim FieldValue As Object = Nothing
        If g_MaxBP.GetCurrentRow(DLL_NAME, VarBkmrk, iRow) Then Return -1
        StatusName = New String(" "c, 64)
        If g_MaxBP.GetFieldValueByPos(DLL_NAME, iRow, 7, FieldValue, StatusName) Then
            Return -1
        End If
        ' The match ignores case, so "in" gives CHECK_IN, while "OUT", an empty field or any other
        ' text gives CHECK_OUT.
        If Convert.ToString(FieldValue).ToUpper = "IN" Then Return VideoStatus.CHECK_IN
        Return VideoStatus.CHECK_OUT
    End Function
    ''' <summary>
    ''' Any code other than CHECK_IN or CHECK_OUT maps to "IN", so an unexpected CheckFlag value
    ''' shows as available in the window.
    ''' </summary>
    Public Function GetVideoStatusName(ByVal StatusCode As VideoStatus) As String
        Select Case StatusCode
            Case VideoStatus.CHECK_IN
                Return "IN"
            Case VideoStatus.CHECK_OUT
                Return "OUT"
            Case Else
                Return "IN"
        End Select
    End Function
    ''' <summary>
    ''' Each part is trimmed before joining with one space, so blank parts leave no doubled spaces:
    ''' "", "Ann", "", "Lee" becomes "Ann Lee". When all four parts are blank, the Company field is
    ''' used instead.
    ''' </summary>
    Public Function CurrentClientName() As String
        Dim ClientName As String

        ClientName = Trim(g_MaxRec.GetFieldValue("Mr/Ms"))
        ClientName = Trim(ClientName & " " & Trim(g_MaxRec.GetFieldValue("First_Name")))
        ClientName = Trim(ClientName & " " & Trim(g_MaxRec.GetFieldValue("Initial")))
        ClientName = Trim(ClientName & " " & Trim(g_MaxRec.GetFieldValue("Last_Name")))

        If ClientName = "" Then
            ClientName = g_MaxRec.GetFieldValue("Company")
        End If

        Return ClientName
    End Function

    ''' <summary>
    ''' 1 is Sunday and 8 to 13 repeat the week, so 9 gives "Monday"; any value outside 1 to 13
    ''' returns Nothing.
    ''' </summary>
    Public Function DayOfTheWeek(ByVal iDay As Integer) As String
        Select Case iDay
            Case 1
                Return "Sunday"
            Case 2
                Return "Monday"
            Case 3
                Return "Tuesday"
            Case 4
                Return "Wednesday"
            Case 5
                Return "Thursday"
            Case 6
                Return "Friday"
            Case 7
                Return "Saturday"
            Case 8
                Return "Sunday"
            Case 9
                Return "Monday"
            Case 10
                Return "Tuesday"
            Case 11
                Return "Wednesday"
            Case 12
                Return "Thursday"
            Case 13
                Return "Friday"
        End Select
        Return Nothing
    End Function

    ' Find out the rental rate for this video category for this length
    ' Returns negative if something wrong (there will be a message)
    Public Function RentalCost( _
        ByVal Category As Object, _
        ByVal Days As Integer) As Decimal
        Dim PricingTable As DataTable
        Dim CategoryRow As DataRow
        ' The pricing table is reloaded on every call; Rows.Find searches the table's primary key,
        ' so LoadPricing must return a table keyed by category, or Find throws
        ' MissingPrimaryKeyException.
        PricingTable = g_DataAccess.LoadPricing()
        CategoryRow = PricingTable.Rows.Find(Category)
        If CategoryRow Is Nothing Then
            MessageBox.Show( _
                "The selected price category is not defined in the database.", _
                "Error", _
                MessageBoxButtons.OK)
            Return -1
        End If
        ' Only rentals of 1 to 5 days have a price column, so Days = 3 reads "Day3"; 0, 6 or more
        ' show a message and return -1. A DBNull price makes CDec throw.
        Select Case Days
            Case 1
                Return CDec(CategoryRow("Day1"))
            Case 2
                Return CDec(CategoryRow("Day2"))
            Case 3
                Return CDec(CategoryRow("Day3"))
            Case 4
                Return CDec(CategoryRow("Day4"))
            Case 5
                Return CDec(CategoryRow("Day5"))
            Case Else
                MessageBox.Show( _
                    "Error - This number of days is not supported.", _
                    "Error", _
                    MessageBoxButtons.OK)
                Return -1
        End Select
    End Function

    ' Write a History note when the video is checked out.
    Public Sub WriteHistoryNoteOut( _
        ByVal iDays As Integer, _
        ByVal sTitle As String, _
        ByVal sYear As String, _
        ByVal sCategory As String)
        Dim msg As Long
        Dim sBuf As String

        ' Builds a three-line note, for example "Check Out <id> - Title (1999)", "3-Day Video
        ' Rental", then the category and price; RentalCost runs here again, so its error messages
        ' can appear while the note is written.
        sBuf = "Check Out " & GetCurrentVideoId() & " - " & _
                sTitle & " (" & sYear & ")" & vbCrLf
        sBuf = sBuf & CStr(iDays) & "-Day Video Rental" & vbCrLf
        sBuf = sBuf & sCategory & " - $" & CStr(RentalCost(sCategory, iDays))

        ' A nonzero AddNote2 result is treated as failure; the note is tagged with the video note
        ' code and type string so it is grouped with the other rental notes.
        msg = g_MaxRec.AddNote2(sBuf, , NOTE_TYPE_VIDEO_CODE, NOTE_TYPE_VIDEO_STR)

        If msg <> 0 Then
            MsgBox("A problem was encountered when logging this transaction. " & _
                "Make sure you have Note Insert rights.")
        End If

    End Sub

    ' Write a History note when the video is checked in
    Public Sub WriteHistoryNoteIn( _
        ByVal bOverdue As Boolean, _
        ByVal sTitle As String, _
        ByVal sYear As String)
        Dim msg As Long
        Dim sBuf As String

        sBuf = "Check In " & GetCurrentVideoId() & " - " & _
                sTitle & " (" & sYear & ")" & vbCrLf

        ' Check if video is returned on time
        If bOverdue Then
            sBuf = sBuf & "Returned Late"
        Else
            sBuf = sBuf & "Returned on Time"
        End If

        msg = g_MaxRec.AddNote2(sBuf, , NOTE_TYPE_VIDEO_CODE, NOTE_TYPE_VIDEO_STR)

        If msg <> 0 Then
            MsgBox("A problem was encountered when logging this transaction. " & _
                "Make sure you have Note Insert rights.")
        End If

    End Sub

    ''' <summary>
    ''' Adds a video: refuses in following mode, gets a blank row from the data layer, lets the user
    ''' fill it in frmMaint in "INSERT" mode, saves it, then appends the same values as a new row in
    ''' the BP window.
    ''' </summary>
    Public Sub Exec_AddVideo()
        Dim IVideoDataRow As System.Data.DataRow
        Dim errormessage As System.Windows.Forms.TextBox
        Dim e As System.Exception
        Dim frm As frmMaint

        ' No activities allow in Follow display mode
        If g_DisplayMode = DisplayMode.DIS_FOLLOWING Then
            Exit Sub
        End If
        Try
            errormessage = New System.Windows.Forms.TextBox
        Catch ex0 As Exception
            ' This is just a workaround for the current Visual Studio debugging problem
            ' that doesn't break the problematic line in original VB code and does goto
            ' the next CATCH line without following normal structure exception handling 
            ' There is an article titled "Out of Context Error" in the TechNet Subctiption
            ' that showing an off topic quick fix
            ' Avoid using Visual Studio Debugging tool for the problematic method
            e = ex0
        End Try

        IVideoDataRow = g_DataAccess.CreateVideoDataRow()
        frm = New frmMaint(IVideoDataRow, "INSERT")
        If frm.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If

        ' The store is written before the window so that a failed save leaves no window row
        ' without a matching record.
        If Not g_DataAccess.AddVideo(frm.VideoRow) Then
            MessageBox.Show( _
                "Error in operating 3rd party tables", DLL_NAME, _
                MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Exit Sub
        End If

        IVideoDataRow = frm.VideoRow
        ' The order must match the window columns: status 7th, three "N/A" fillers, VideoId 11th.
        ' & "" turns a null into an empty string, and a null Year or a Year of 0 is shown blank.
        Dim varValues As Object = _
        {IVideoDataRow.Item("Title") & "", _
            IVideoDataRow.Item("Director") & "", _
            IIf(IsDBNull(IVideoDataRow.Item("Year")) OrElse IVideoDataRow.Item("Year") = 0, "", IVideoDataRow.Item("Year")), _
            IVideoDataRow.Item("Rating") & "", _
            IVideoDataRow.Item("Genre") & "", _
            IVideoDataRow.Item("Category") & "", _
            GetVideoStatusName(CInt(IVideoDataRow.Item("CheckFlag"))), _
            "N/A", _
            "N/A", _
            "N/A", _
            IVideoDataRow.Item("VideoId")}

        Dim iRow As Integer
        ' A nonzero return from GetRowCount or InsertRow jumps to the shared automation error
        ' message.
        If g_MaxBP.GetRowCount(DLL_NAME, iRow) Then GoTo automation_error

        If g_MaxBP.InsertRow(DLL_NAME, _
                             Nothing, _
                             varValues) Then GoTo automation_error

        ' Without this Exit Sub the success path would fall through into the error label and show
        ' the message.
        Exit Sub

automation_error:
        MessageBox.Show( _
                "An automation error has occurred. " & _
                "This BP Window may have become unstable. " & _
                "Restart Valraria.", DLL_NAME, _
                MessageBoxButtons.OK, MessageBoxIcon.Stop)

    End Sub

    ''' <summary>
    ''' Edits the video on the current row: loads it by ID, shows frmMaint in "EDIT" mode, saves the
    ''' edited row, then overwrites the current window row by position.
    ''' </summary>
    Public Sub Exec_EditVideo()
        Dim IVideoDataRow As System.Data.DataRow
        Dim IVideoId As String
        Dim frm As frmMaint
        Dim VariantBookmark As Object
        Dim iRow As Integer

        ' No activities allow in Follow display mode
        If g_DisplayMode = DisplayMode.DIS_FOLLOWING Then
            Exit Sub
        End If
        IVideoId = GetCurrentVideoId()
        If IVideoId Is Nothing Then
            Exit Sub
        End If

        IVideoDataRow = g_DataAccess.GetVideo(IVideoId)
        frm = New frmMaint(IVideoDataRow, "EDIT")
        If frm.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If

        IVideoDataRow = frm.VideoRow
        If Not g_DataAccess.UpdateVideo(IVideoDataRow) Then
            MessageBox.Show( _
                "Error in operating 3rd party tables", DLL_NAME, _
                MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Exit Sub
        End If

        VariantBookmark = Nothing
        ' The current row position is read again after the dialog closes and the save succeeds,
        ' and it is used for ModifyRowByPos below.
        If g_MaxBP.GetCurrentRow(DLL_NAME, VariantBookmark, iRow) Then GoTo automation_error

        ' Same column layout as in Exec_AddVideo; a change to either array needs the same change
        ' in the other, and in the window columns.
        Dim varValues As Object = _
        {IVideoDataRow.Item("Title") & "", _
             IVideoDataRow.Item("Director") & "", _
             IIf(IsDBNull(IVideoDataRow.Item("Year")) OrElse IVideoDataRow.Item("Year") = 0, "", IVideoDataRow.Item("Year")), _
             IVideoDataRow.Item("Rating") & "", _
             IVideoDataRow.Item("Genre") & "", _
             IVideoDataRow.Item("Category") & "", _
             GetVideoStatusName(CInt(IVideoDataRow.Item("CheckFlag"))), _
             "N/A", _
             "N/A", _
             "N/A", _
             IVideoDataRow.Item("VideoId")}

        If g_MaxBP.ModifyRowByPos(DLL_NAME, iRow, varValues) Then GoTo automation_error

        Exit Sub

automation_error:
        MessageBox.Show( _
                "An automation error has occurred. " & _
                "This BP Window may have become unstable. " & _
                "Restart Valraria.", DLL_NAME, _
                MessageBoxButtons.OK, MessageBoxIcon.Stop)
    End Sub

    ''' <summary>
    ''' Deletes the video on the current row after an OK/Cancel confirmation, first from the store
    ''' and then from the window by row position.
    ''' </summary>
    Public Sub Exec_DeleteVideo()
        Dim IVideoId As String
        Dim VariantBookmark As Object
        Dim iRow As Integer

        ' No activities allow in Follow display mode
        If g_DisplayMode = DisplayMode.DIS_FOLLOWING Then
            Exit Sub
        End If
        IVideoId = GetCurrentVideoId()
        If IVideoId Is Nothing Then
            Exit Sub
        End If

        If MessageBox.Show( _
                "Are you sure you want to permanently delete this video from the database?", DLL_NAME, _
                MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> _
            Windows.Forms.DialogResult.OK Then Exit Sub
        If Not g_DataAccess.DeleteVideo(IVideoId) Then
            MessageBox.Show( _
               "Error in operating 3rd party tables", DLL_NAME, _
               MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Exit Sub
        End If

        VariantBookmark = Nothing
        ' The record is already gone from the store at this point, so a failure here or in
        ' DeleteRowByPos shows only the automation message and leaves the row in the window.
        If g_MaxBP.GetCurrentRow(DLL_NAME, VariantBookmark, iRow) Then GoTo automation_error

        If g_MaxBP.DeleteRowByPos(DLL_NAME, iRow) Then GoTo automation_error

        Exit Sub

automation_error:
        MessageBox.Show( _
                "An automation error has occurred. " & _
                "This BP Window may have become unstable. " & _
                "Restart Valraria.", DLL_NAME, _
                MessageBoxButtons.OK, MessageBoxIcon.Stop)
    End Sub
    ''' <summary>
    ''' Chooses the rental direction from the row status: in full mode a checked-in video is rented
    ''' out and any other status is returned; in following mode a checked-in video is ignored, so
    ''' only returns happen.
    ''' </summary>
    Public Sub Exec_CheckInOut()
        Dim IOnLoan As Boolean
        Dim IOverdue As Boolean
        Dim IVideoId As String


        IVideoId = GetCurrentVideoId()
        If IVideoId Is Nothing Then Exit Sub
        If g_DisplayMode = DisplayMode.DIS_FULL Then
            If GetCurrentVideoStatus() = VideoStatus.CHECK_IN Then
                IOnLoan = False
            Else
                IOnLoan = True
            End If
        Else
            If GetCurrentVideoStatus() = VideoStatus.CHECK_IN Then
                Exit Sub
            Else
                IOnLoan = True
            End If
        End If
        If IOnLoan Then
            Dim RentalDate As Date
            Dim DueDate As Date
            Dim DueDateString As String = Nothing
            Dim iNo As Short
            Dim ICuId As String = Nothing
            Dim message As String
            ' The loan details come back through ByRef arguments: rental date, due date as text,
            ' customer ID and contact number.
            If Not g_DataAccess.GetVideoCheckOutInfo(IVideoId, RentalDate, DueDateString, ICuId, iNo) Then
                MessageBox.Show( _
                    "Error in operating 3rd party tables", DLL_NAME, _
                    MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Exit Sub
            End If
            ' CDate parses the due date with the current culture; text it cannot parse throws.
            DueDate = CDate(DueDateString)
            message = "This video is already checked out to Customer # " & ICuId & "-" & iNo & "." & vbCrLf & _
                    "Would you like to check it in?"
            If MessageBox.Show( _
                message, DLL_NAME, _
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
            ' Only the date parts are compared, so a video due today is on time and one due
            ' yesterday is overdue.
            If DueDate.Date < Now.Date Then
                IOverdue = True
                MessageBox.Show( _
                    "This video was due on " & CStr(DueDate) & ". " & _
                    "Collect the late charge.", DLL_NAME, _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                IOverdue = False
            End If

            ' The return is stamped with the current time; the window status and history note are
            ' updated only after the store accepts it.
            If Not g_DataAccess.CheckIn(IVideoId, Now) Then
                MessageBox.Show( _
                "Error in operating 3rd party tables", DLL_NAME, _
                MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Exit Sub
            End If

            SetCurrentVideoStatus(VideoStatus.CHECK_IN)
            Dim IVideo As DataRow
            IVideo = g_DataAccess.GetVideo(IVideoId)
            Dim YearString As String
            YearString = " "
            ' A null Year is shown as a single space in the note instead of failing in CStr.
            If Not IsDBNull(IVideo.Item("Year")) Then YearString = CStr(IVideo.Item("Year"))
            WriteHistoryNoteIn(IOverdue, _
                CStr(IVideo.Item("Title")), YearString)
        Else
            ' Rent the video.  
            ' First, check for a non-prospect selected

            If g_MaxRec.GetListCount <= 0 Then
                MessageBox.Show( _
                        "No customer is selected to rent this video.  " & _
                        "Select a customer and try again.", DLL_NAME, _
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim CuId As String
            Dim CuNo As Object

            ' A rental needs the current record's identification and a numeric contact number;
            ' either one missing shows the message below and stops.
            CuId = g_MaxRec.GetFieldValue("IDentification")
            CuNo = g_MaxRec.GetFieldValue("Contact_Number")

            If CuId Is Nothing Or Not IsNumeric(CuNo) Then
                MessageBox.Show( _
                        "No customer is selected to rent this video.  " & _
                        "Select a customer and try again.", DLL_NAME, _
                        MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Exit Sub
            End If

            ' Process Rent check out dialog

            Dim frm As frmRent

            Dim IVideo As DataRow
            IVideo = g_DataAccess.GetVideo(IVideoId)

            Dim errormessage As System.Windows.Forms.TextBox
            Dim e As System.Exception

            Try
                errormessage = New System.Windows.Forms.TextBox
            Catch ex0 As Exception
                ' This is just a workaround for the current Visual Studio debugging problem
                ' that doesn't break the problematic line in original VB code and does goto
                ' the next CATCH line without following normal structure exception handling 
                ' There is an article titled "Out of Context Error" in the TechNet Subctiption
                ' that showing an off topic quick fix
                ' Avoid using Visual Studio Debugging tool for the problematic method
                e = ex0
            End Try

            frm = New frmRent(IVideo)

            ' Only Cancel stops the rental; any other dialog result goes on to CheckOut using
            ' frm.DaysRented.
            If frm.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If

            ' Convert.ToInt16 throws OverflowException if the contact number is numeric but
            ' outside the Short range.
            If Not g_DataAccess.CheckOut( _
                                IVideoId, _
                                CuId, _
                                Convert.ToInt16(CuNo), _
                                Now, _
                                frm.DaysRented) Then

                MessageBox.Show("Error in operating 3rd party tables", _
                         DLL_NAME, _
                         MessageBoxButtons.OK, _
                         MessageBoxIcon.Stop)
                Exit Sub
            End If

            SetCurrentVideoStatus(VideoStatus.CHECK_OUT)
            Dim YearString As String
            YearString = " "
            If Not IsDBNull(IVideo.Item("Year")) Then YearString = CStr(IVideo.Item("Year"))
            WriteHistoryNoteOut(frm.DaysRented, _
                CStr(IVideo.Item("Title")), _
                YearString, _
                CStr(IVideo.Item("Category")))
        End If
        ' In following mode the window list is reloaded after the change; in full mode only the
        ' status cell set above is updated.
        If g_DisplayMode = DisplayMode.DIS_FOLLOWING Then
            g_MaxBP.RefreshList(DLL_NAME)
        End If
    End Sub

End Module
