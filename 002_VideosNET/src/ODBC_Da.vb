' Stores a video-rental catalogue, its pricing and its rental records in generic ODBC tables, and
' implements IDataAccess over them. Custom_Independent holds one row per video, one row per price
' category and one marker row, each told apart by App_Id. Custom_Child holds rental records whose
' Text1 is the video id and whose Date1, Date2 and Date3 are the rental, due and return dates, and
' the optional C_Genre table holds one genre per video. Open must run first: it builds the
' connection string and sets the initialized and genre-table flags that the other methods read.
' Each method then opens its own connection, runs its statements in a fixed order, turns any
' exception into False or Nothing, and closes the connection in Finally.
Imports System.Data.Odbc

Public Class ODBC_Da
    Implements IDataAccess
    ' -----------------------------------------------------------------------------
    Private m_User As String
    ''' <summary>
    ''' Credentials given to Open. They are only recorded here; the connection string built from
    ''' them in Open is what every other method uses.
    ''' </summary>
    Private m_Pwd As String
    ''' <summary>
    ''' Set by Open when counting C_Genre succeeds, and by CreateUserDefinedField. AddVideo,
    ''' UpdateVideo, DeleteVideo, GetVideo, LoadVideos and both install methods skip or change their
    ''' genre work when it is False.
    ''' </summary>
    Private m_UDF_Created As Boolean
    ''' <summary>
    ''' True when the system marker row exists in Custom_Independent. Open sets it from that row,
    ''' InstallBPViewData sets it True once the marker is written, and UninstallBPViewData sets it
    ''' False.
    ''' </summary>
    Private m_Inited As Boolean
    ''' <summary>
    ''' Empty until Open builds it from the current database name. Every data method connects with
    ''' it, so they depend on Open having run.
    ''' </summary>
    Private m_ConnStr As String
    ''' <summary>
    ''' Supplies date-string formatting, serial numbers, the DataTable and DataSet schemas, and the
    ''' genre and rating lookups this class hands back.
    ''' </summary>
    Private m_DaMgr As DataAccessMgr

    Public Sub New(ByVal DaMgr As DataAccessMgr)
        m_DaMgr = DaMgr
    End Sub

    ' -----------------------------------------------------------------------------
    ' METHODS 
    ' -----------------------------------------------------------------------------
    Public Function CheckIn(ByVal VideoId As String, _
                            ByVal CheckInDate As Date) _
                            As Boolean _
                            Implements IDataAccess.CheckIn
        ' Do a check-in action.
        Dim oOleCon As New OdbcConnection
        ' Closes the open rental record by stamping its return date, then marks the video as in
        ' stock (Number2=1). Returns True only when each of the two updates changes at least one
        ' row.
        oOleCon.ConnectionString = m_ConnStr

        Dim sVidChildSQL As String
        Dim sVideoUpSQL As String
        ' The return date is inlined as a formatted string, while the video id is a positional
        ' parameter. "Date3 is NULL" limits the update to the open rental, so a video with no open
        ' rental changes nothing and the stock flag is left alone.
        sVidChildSQL = "UPDATE Custom_Child SET Date3='" & _
            m_DaMgr.GetODBCDateString(CheckInDate) & _
            "' WHERE App_Id='PELRAVEL_BPViewPlugins' AND Entity_Type=1 " & _
            "AND Text1=? AND Date3 is NULL"
        sVideoUpSQL = "UPDATE Custom_Independent SET Number2=1" & _
            " WHERE App_Id='PELRAVEL_BPViewPlugins_Video'" & _
            " AND Custom_Id=? AND Custom_Number=0"

        Dim oOleCom As New OdbcCommand
        ' The single parameter serves both statements, because each has exactly one ? placeholder
        ' and both are bound to the video id.
        oOleCom.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoId

        Dim bSuccess As Boolean = False
        Try
            oOleCon.Open()
            oOleCom.Connection = oOleCon

            oOleCom.CommandText = sVidChildSQL
            ' The stock flag is touched only after a rental was actually closed.
            If oOleCom.ExecuteNonQuery > 0 Then
                bSuccess = True
            End If

            If bSuccess = True Then
                oOleCom.CommandText = sVideoUpSQL
                If oOleCom.ExecuteNonQuery <= 0 Then
                    bSuccess = False
                End If
            End If

            ' If the rental row was closed but the flag update matched no video row, the result is
            ' False, yet the return date stays written because the two statements share no
            ' transaction.
            CheckIn = bSuccess
        Catch ex As Exception
            CheckIn = False
        Finally
            oOleCon.Close()
        End Try
    End Function

    Public Function CheckOut(ByVal VideoId As String, _
                             ByVal CustomerId As String, _
                             ByVal ContactNo As Int16, _
                             ByVal CheckOutDate As Date, _
                             ByVal DaysOfRental As Integer) _
                             As Boolean _
                             Implements IDataAccess.CheckOut

        ' Do a check-out action.
        ' Data change: a record ADDED to Custom_Child
        Dim oOleCon As New OdbcConnection
        ' Adds a rental record to Custom_Child, then marks the video as out of stock (Number2=0).
        oOleCon.ConnectionString = m_ConnStr
        Dim sVidChildAddSQL As String
        Dim sVideoUpSQL As String

        ' calculate due date from rental date and rental days.
        Dim DueDate As Date
        ' Adds the rental length to the checkout moment. For example, DaysOfRental 3 gives a due
        ' date three days later, and only its date part is written, through GetODBCDateString.
        DueDate = CheckOutDate.AddDays(DaysOfRental)

        ' ODBC placeholders are positional, so the parameters below must be added in this order:
        ' Custom_Id, Client_Id, Client_Number, Text1, Date1, Date2.
        sVidChildAddSQL = _
"INSERT INTO Custom_Child (App_Id , Custom_Id, Custom_Number, Client_Id, " & _
"Client_Number, Text1, Date1, Date2) VALUES ('PELRAVEL_BPViewPlugins', " & _
"?, 0, ?, ?, ?, ?, ?)"

        Dim oOleAddChildCom As New OdbcCommand(sVidChildAddSQL, oOleCon)
        ' The rental row's Custom_Id comes from the manager's GetSerialNo.
        oOleAddChildCom.Parameters.Add(New Odbc.OdbcParameter("@SerialNo", Odbc.OdbcType.VarChar)).Value = m_DaMgr.GetSerialNo()
        oOleAddChildCom.Parameters.Add(New Odbc.OdbcParameter("@CustomerId", Odbc.OdbcType.VarChar)).Value = CustomerId
        oOleAddChildCom.Parameters.Add(New Odbc.OdbcParameter("@ContactNo", Odbc.OdbcType.SmallInt)).Value = ContactNo
        oOleAddChildCom.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoId
        ' The rental date is sent as a date-time string and the due date as a date-only string,
        ' both bound as VarChar rather than as date types.
        oOleAddChildCom.Parameters.Add(New Odbc.OdbcParameter("@RentalDate", Odbc.OdbcType.VarChar)).Value = m_DaMgr.GetODBCDateTimeString(CheckOutDate)
        oOleAddChildCom.Parameters.Add(New Odbc.OdbcParameter("@DueDate", Odbc.OdbcType.VarChar)).Value = m_DaMgr.GetODBCDateString(DueDate)


        sVideoUpSQL = "UPDATE Custom_Independent SET Number2= 0" & _
             " WHERE App_Id='PELRAVEL_BPViewPlugins_Video' AND Custom_Id=?" & _
             " AND Custom_Number=0"

        Dim oOleCom As New OdbcCommand(sVideoUpSQL, oOleCon)
        oOleCom.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoId

        Dim bSuccess As Boolean = False
        Try
            oOleCon.Open()
            ' The flag update runs only after the insert added a row. If the insert works but the
            ' flag update matches no video, the result is False and the inserted rental row
            ' remains.
            If oOleAddChildCom.ExecuteNonQuery > 0 Then
                bSuccess = True
            End If

            If bSuccess = True Then
                If oOleCom.ExecuteNonQuery <= 0 Then
                    bSuccess = False
                End If
            End If

            CheckOut = bSuccess
        Catch ex As Exception
            CheckOut = False
        Finally
            oOleCon.Close()
        End Try
    End Function

    Public Function AddVideo(ByVal VideoDataRow As DataRow) As Boolean _
                             Implements IDataAccess.AddVideo
        ' Inserts the video row with Number2=1, meaning in stock. When C_Genre exists, it also
        ' inserts a genre row keyed by the video id with Contact_Number 0.
        Dim oOleCon As New OdbcConnection(m_ConnStr)
        Dim sSQL As String
        sSQL = "INSERT INTO Custom_Independent " & _
            "(App_Id , Custom_Id , Custom_Number , Name , Text1 , " & _
            "Number1 , Text2 , Text4 , Number2)  " & _
            "VALUES ('PELRAVEL_BPViewPlugins_Video', ?, 0, ?, ?, ?, " & _
            "?, ?, 1)"
        Dim oOlCmdVideo As New OdbcCommand(sSQL, oOleCon)
        ' These column lookups run before the Try. A row lacking one of the named columns throws
        ' to the caller instead of returning False.
        oOlCmdVideo.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoDataRow("VideoId")
        oOlCmdVideo.Parameters.Add(New Odbc.OdbcParameter("@Title", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Title")
        oOlCmdVideo.Parameters.Add(New Odbc.OdbcParameter("@Director", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Director")
        oOlCmdVideo.Parameters.Add(New Odbc.OdbcParameter("@Year", Odbc.OdbcType.Int)).Value = VideoDataRow("Year")
        oOlCmdVideo.Parameters.Add(New Odbc.OdbcParameter("@Rating", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Rating")
        oOlCmdVideo.Parameters.Add(New Odbc.OdbcParameter("@Category", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Category")

        sSQL = "INSERT INTO C_Genre (Client_Id,Contact_Number,C_Genre) VALUES (?,0,?)"
        Dim oOleCmdGenre As New OdbcCommand(sSQL, oOleCon)
        oOleCmdGenre.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoDataRow("VideoId")
        oOleCmdGenre.Parameters.Add(New Odbc.OdbcParameter("@Genre", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Genre")

        Dim bSuccess As Boolean = False
        Try
            oOleCon.Open()

            If oOlCmdVideo.ExecuteNonQuery > 0 Then
                bSuccess = True
            End If

            If bSuccess = True Then
                ' Without C_Genre the genre is not stored, and the result depends only on the
                ' video insert.
                If m_UDF_Created Then
                    If oOleCmdGenre.ExecuteNonQuery <= 0 Then
                        bSuccess = False
                    End If
                End If
            End If

            AddVideo = bSuccess
        Catch ex As Exception
            AddVideo = False
        Finally
            oOleCon.Close()
        End Try
    End Function

    Public Function UpdateVideo(ByVal VideoDataRow As DataRow) As Boolean _
                                Implements IDataAccess.UpdateVideo

        ' Rewrites the five descriptive fields of one video and, when C_Genre exists, its genre
        ' row. The stock flag Number2 is not changed here.
        Dim oOleCon As New OdbcConnection(m_ConnStr)
        Dim sSQL As String
        sSQL = "UPDATE Custom_Independent SET " & _
                "Name=     ?,Text1=    ?,Number1=  ?,Text2=    ?,Text4=    ? " & _
                "WHERE App_Id='PELRAVEL_BPViewPlugins_Video' " & _
                "AND Custom_Id=        ? " & _
                "AND Custom_Number=    0"
        Dim oOleCmdVideoUp As New Odbc.OdbcCommand(sSQL, oOleCon)
        oOleCmdVideoUp.Parameters.Add(New Odbc.OdbcParameter("@Title", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Title")
        oOleCmdVideoUp.Parameters.Add(New Odbc.OdbcParameter("@Director", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Director")
        oOleCmdVideoUp.Parameters.Add(New Odbc.OdbcParameter("@Year", Odbc.OdbcType.Int)).Value = VideoDataRow("Year")
        oOleCmdVideoUp.Parameters.Add(New Odbc.OdbcParameter("@Rating", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Rating")
        oOleCmdVideoUp.Parameters.Add(New Odbc.OdbcParameter("@Category", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Category")
        ' The video id is added last because its placeholder sits in the WHERE clause, after the
        ' five SET placeholders.
        oOleCmdVideoUp.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoDataRow("VideoId")

        sSQL = "UPDATE C_Genre SET C_Genre= ?  WHERE Client_Id=      ? AND Contact_Number=   0"
        Dim oOleCmdGenreUp As New Odbc.OdbcCommand(sSQL, oOleCon)
        ' Genre is bound first and the video id second, matching the order of the placeholders in
        ' the genre UPDATE.
        oOleCmdGenreUp.Parameters.Add(New Odbc.OdbcParameter("@Genre", Odbc.OdbcType.VarChar)).Value = VideoDataRow("Genre")
        oOleCmdGenreUp.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoDataRow("VideoId")

        Dim bSuccess As Boolean = False
        Try
            oOleCon.Open()

            If oOleCmdVideoUp.ExecuteNonQuery > 0 Then
                bSuccess = True
            End If

            If bSuccess = True Then
                If m_UDF_Created Then
                    ' A video with no C_Genre row makes this update match zero rows, so the method
                    ' returns False even though the video fields were already updated.
                    If oOleCmdGenreUp.ExecuteNonQuery <= 0 Then
                        bSuccess = False
                    End If
                End If
            End If

            UpdateVideo = bSuccess
        Catch ex As Exception
            UpdateVideo = False
        Finally
            oOleCon.Close()
        End Try
    End Function

    Public Function DeleteVideo(ByVal VideoId As String) As Boolean _
                                Implements IDataAccess.DeleteVideo
        ' Removes a video's rental records, its genre row and its catalogue row, in that order,
        ' over one connection.
        Dim oOleCon As New OdbcConnection(m_ConnStr)
        Dim sSQL As String
        sSQL = "DELETE FROM Custom_Child " & _
             " WHERE App_Id='PELRAVEL_BPViewPlugins' AND Text1=?"
        Dim oOleCmdChild As New OdbcCommand(sSQL, oOleCon)
        oOleCmdChild.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoId

        sSQL = "DELETE FROM Custom_Independent " & _
             " WHERE App_Id='PELRAVEL_BPViewPlugins_Video' AND Custom_Id= ? " & _
             "AND Custom_Number=0"
        Dim oOleCmdIndep As New OdbcCommand(sSQL, oOleCon)
        oOleCmdIndep.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoId


        sSQL = "DELETE FROM C_Genre WHERE Client_Id= ? AND Contact_Number=0"
        Dim oOleCmdGenre As New OdbcCommand(sSQL, oOleCon)
        oOleCmdGenre.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoId

        Dim bSuccess As Boolean = False
        Try
            oOleCon.Open()


            ' The rental and genre deletes count as successful at zero rows (>= 0), so a video
            ' with no history or genre can still be removed. Only the final catalogue delete must
            ' hit a row for the method to return True.
            If oOleCmdChild.ExecuteNonQuery >= 0 Then
                bSuccess = True
            End If

            If bSuccess = True Then
                If m_UDF_Created Then
                    If oOleCmdGenre.ExecuteNonQuery < 0 Then
                        bSuccess = False
                    End If
                End If
            End If

            ' The catalogue row goes last. If an earlier delete throws, the video row is kept and
            ' the method returns False.
            If bSuccess = True Then
                If oOleCmdIndep.ExecuteNonQuery <= 0 Then
                    bSuccess = False
                End If
            End If

            DeleteVideo = bSuccess
        Catch ex As Exception
            DeleteVideo = False
        Finally
            oOleCon.Close()
        End Try
    End Function

    Public Function GetVideo(ByVal VideoId As String) As DataRow _
                             Implements IDataAccess.GetVideo


        ' The row comes from the manager's video schema. When no video matches, this row is still
        ' returned with its columns left at their defaults; Nothing is returned only on an
        ' exception.
        Dim VidDataRow As DataRow
        VidDataRow = CreateVideoDataRow()


        ' Do a select where VideoId=XQA1
        Dim sVideoNumSQL As String = "SELECT * " & _
            "FROM Custom_Independent WHERE App_Id='PELRAVEL_BPViewPlugins_Video' AND Custom_Id=?" & _
            " AND Custom_Number=0"

        Dim oOleCon As New OdbcConnection(m_ConnStr)

        Try
            Dim oOleVideoNumCom As New OdbcCommand(sVideoNumSQL, oOleCon)
            oOleVideoNumCom.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoId

            oOleCon.Open()
            ' SingleRow asks the provider for at most one row, which is all this lookup uses.
            Dim oOleVideoNum As OdbcDataReader = _
                oOleVideoNumCom.ExecuteReader(CommandBehavior.SingleRow)


            If (oOleVideoNum.Read) Then
                VidDataRow.Item("VideoId") = VideoId
                VidDataRow.Item("Title") = oOleVideoNum.Item("Name")
                VidDataRow.Item("Director") = oOleVideoNum.Item("Text1")
                VidDataRow.Item("Year") = oOleVideoNum.Item("Number1")
                VidDataRow.Item("Rating") = oOleVideoNum.Item("Text2")
                VidDataRow.Item("Category") = oOleVideoNum.Item("Text4")
                ' CheckFlag mirrors Number2: AddVideo and CheckIn set it to 1 and CheckOut sets it
                ' to 0.
                VidDataRow.Item("CheckFlag") = oOleVideoNum.Item("Number2")
            End If

            ' The reader must be closed before the same connection can run the genre query.
            oOleVideoNum.Close()

            If m_UDF_Created Then
                Dim sVidGnrSQL = "SELECT C_Genre FROM C_Genre WHERE Client_Id=?" & _
                    " AND Contact_Number=0"
                ' The command and its video id parameter are reused; only the SQL text changes,
                ' and it still has one placeholder.
                oOleVideoNumCom.CommandText = sVidGnrSQL
                ' Convert.ToString turns a missing result or DBNull into an empty string, so a
                ' video without a genre row gets "" instead of an exception.
                VidDataRow.Item("Genre") = Convert.ToString(oOleVideoNumCom.ExecuteScalar)
            End If

            GetVideo = VidDataRow
        Catch ex As Exception
            GetVideo = Nothing
        Finally
            oOleCon.Close()
        End Try
    End Function

    Public Function GetVideoCheckOutInfo(ByVal VideoId As String, _
                                         ByRef RentalDate As Date, _
                                         ByRef DueDate As String, _
                                         ByRef CuId As String, _
                                         ByRef CuNo As Int16) _
                                         As Boolean _
                                         Implements IDataAccess.GetVideoCheckOutInfo
        ' Reports who holds a video and when it is due. The ByRef outputs are assigned only on the
        ' True path.
        Dim oOleCon As New OdbcConnection(m_ConnStr)
        Dim sAvailableVideoSQL As String

        ' Sorting by Date1 descending makes the first row read the most recent rental of this
        ' video.
        sAvailableVideoSQL = _
        "SELECT Text1 as VideoId, Date1 as RentalDate, Date2 as DueDate, " & _
        "Date3 as ReturnDate, Client_Id as CustomerId, Client_Number as ContactNo FROM Custom_Child WHERE App_Id='PELRAVEL_BPViewPlugins' AND Entity_Type=1" & _
            " AND " & _
             "Text1=? ORDER BY Date1 Desc"

        Try

            Dim oOLCmd As New OdbcCommand(sAvailableVideoSQL, oOleCon)
            oOLCmd.Parameters.Add(New Odbc.OdbcParameter("@VideoId", Odbc.OdbcType.VarChar)).Value = VideoId

            oOleCon.Open()
            Dim oOLDr As OdbcDataReader = _
                                            oOLCmd.ExecuteReader()

            If (oOLDr.Read) Then
                ' The latest rental counts as still out when its return date is NULL or formats as
                ' 1900-01-01. If that latest rental was returned, the result is False even when an
                ' older row is still open.
                If IsDBNull(oOLDr.Item("ReturnDate")) OrElse _
                    m_DaMgr.GetODBCDateString(CType(oOLDr.Item("ReturnDate"), Date)) = _
                        "1900-01-01" _
                                   Then
                    RentalDate = CType(oOLDr.Item("RentalDate"), Date)
                    DueDate = CType(oOLDr.Item("DueDate"), String)
                    CuId = CType(oOLDr.Item("CustomerId"), String)
                    ' Convert.ToInt16 throws on a DBNull contact number, which is caught and gives
                    ' False.
                    CuNo = Convert.ToInt16(oOLDr.Item("ContactNo"))
                    GetVideoCheckOutInfo = True
                Else
                    GetVideoCheckOutInfo = False
                End If
            Else
                GetVideoCheckOutInfo = False
            End If

            oOLDr.Close()

        Catch ex As Exception
            GetVideoCheckOutInfo = False
        Finally
            oOleCon.Close()
        End Try

    End Function

    Public Function LoadPricing() As DataTable _
                                  Implements IDataAccess.LoadPricing

        ' Reads every pricing row into the manager's pricing table, with Day1 to Day4 taken from
        ' currency columns and Day5 from a text column.
        Dim oOleCon As New OdbcConnection
        oOleCon.ConnectionString = m_ConnStr
        Dim oOleCom As New OdbcCommand

        oOleCom.Connection = oOleCon
        oOleCom.CommandType = CommandType.Text

        ' The aliases in the SELECT below must match this table's column names, because the values
        ' are copied by name.
        Dim PricingDataTable As DataTable = _
            m_DaMgr.CreatePricingDataTable
        Dim PricingRow As DataRow

        Try
            oOleCom.CommandText = "SELECT Custom_Id as Category, " & _
"Currency1 as Day1, Currency2 as Day2, Currency3 as Day3, " & _
"Currency4 as Day4, Text1 as Day5 " & _
"FROM Custom_Independent WHERE App_Id='PELRAVEL_BPViewPlugins_Price'"

            oOleCon.Open()

            Dim oOleDR As OdbcDataReader = oOleCom.ExecuteReader
            While oOleDR.Read
                PricingRow = PricingDataTable.NewRow
                PricingRow.Item("Category") = oOleDR.Item("Category")
                PricingRow.Item("Day1") = oOleDR.Item("Day1")
                PricingRow.Item("Day2") = oOleDR.Item("Day2")
                PricingRow.Item("Day3") = oOleDR.Item("Day3")
                PricingRow.Item("Day4") = oOleDR.Item("Day4")
                ' Day5 is read from the text column Text1 and parsed with the invariant culture it
                ' was installed in. A null value makes Convert.ToDecimal throw, and the method then
                ' returns Nothing.
                PricingRow.Item("Day5") = Convert.ToDecimal(oOleDR.Item("Day5"), System.Globalization.CultureInfo.InvariantCulture)
                PricingDataTable.Rows.Add(PricingRow)
            End While

            oOleDR.Close()

            LoadPricing = PricingDataTable
        Catch ex As Exception
            LoadPricing = Nothing
        Finally
            oOleCon.Close()
        End Try
    End Function

    Public Function LoadVideos(Optional ByVal CustomerId As String = "", _
                               Optional ByVal ContactNo As Int16 = 0) As DataSet _
                          Implements IDataAccess.LoadVideos
        ' With no CustomerId it returns the whole catalogue. With a CustomerId it returns only the
        ' videos in that customer's rental records, plus their full rental history. Results go
        ' into the manager's BPView DataSet.
        Dim oOleCon As New OdbcConnection
        oOleCon.ConnectionString = m_ConnStr
        Dim oOleCom As New OdbcCommand

        oOleCom.Connection = oOleCon
        oOleCom.CommandType = CommandType.Text

        Dim oOleDar As New OdbcDataAdapter

        Dim dsBPView As DataSet = m_DaMgr.CreateBPViewDataSet

        Try
            If CustomerId = "" Then
                ' With C_Genre, a LEFT OUTER JOIN keeps videos that have no genre row, with Genre
                ' null. Without it, NULL() still supplies a Genre column so the result has the
                ' same shape.
                If m_UDF_Created Then
                    oOleCom.CommandText = "SELECT Custom_Id as VideoId, " & _
                            "Name as Title, Text1 as Director, Number1 as Year, " & _
                            "Text2 as Rating, C_Genre as Genre, Text4 as Category, " & _
                            "Number2 as CheckFlag " & _
                            "FROM Custom_Independent " & _
                            "LEFT OUTER JOIN C_Genre ON Custom_Id=Client_Id " & _
                            " AND Custom_Number = Contact_Number " & _
                            " WHERE App_Id='PELRAVEL_BPViewPlugins_Video'"
                Else
                    oOleCom.CommandText = "SELECT Custom_Id as VideoId, " & _
                            "Name as Title, Text1 as Director, Number1 as Year, " & _
                            "Text2 as Rating, NULL() as Genre, Text4 as Category, " & _
                            "Number2 as CheckFlag " & _
                            "FROM Custom_Independent " & _
                            "WHERE App_Id='PELRAVEL_BPViewPlugins_Video'"
                End If
            Else
                ' Only the customer id is a bound parameter. ContactNo is written into the SQL
                ' text by CStr, so contact number 2 becomes "Client_Number=2".
                oOleCom.Parameters.Add(New Odbc.OdbcParameter("@CustomerId", Odbc.OdbcType.VarChar)).Value = CustomerId
                If m_UDF_Created Then
                    ' The subquery picks every video this customer has any rental record for,
                    ' whether it was returned or not.
                    oOleCom.CommandText = _
                            "SELECT Custom_Independent.Custom_Id as VideoId, " & _
                            "Custom_Independent.Name as Title, " & _
                            "Custom_Independent.Text1 as Director, " & _
                            "Custom_Independent.Number1 as Year, " & _
                            "Custom_Independent.Text2 as Rating, " & _
                            "C_Genre as Genre, " & _
                            "Custom_Independent.Text4 as Category, " & _
                            "Custom_Independent.Number2 as CheckFlag " & _
                            "FROM Custom_Independent " & _
                            "LEFT OUTER JOIN C_Genre ON Custom_Independent.Custom_Id=C_Genre.Client_Id " & _
                            " AND Custom_Independent.Custom_Number = C_Genre.Contact_Number " & _
                            " WHERE Custom_Independent.App_Id='PELRAVEL_BPViewPlugins_Video' " & _
                            "AND Custom_Independent.Custom_Id IN " & _
                            " (SELECT Custom_Child.Text1 " & _
                            "FROM Custom_Child " & _
                            " WHERE Custom_Child.Entity_Type=1" & _
                            " AND Custom_Child.Client_Id=?" & _
                            " AND Custom_Child.Client_Number=" & CStr(ContactNo) & ")"
                Else
                    oOleCom.CommandText = _
                            "SELECT Custom_Independent.Custom_Id as VideoId, " & _
                            "Custom_Independent.Name as Title, " & _
                            "Custom_Independent.Text1 as Director, " & _
                            "Custom_Independent.Number1 as Year, " & _
                            "Custom_Independent.Text2 as Rating, " & _
                            "NULL() as Genre, " & _
                            "Custom_Independent.Text4 as Category, " & _
                            "Custom_Independent.Number2 as CheckFlag " & _
                            "FROM Custom_Independent " & _
                            " WHERE Custom_Independent.App_Id='PELRAVEL_BPViewPlugins_Video' " & _
                            "AND Custom_Independent.Custom_Id IN " & _
                            "(SELECT Custom_Child.Text1 " & _
                            "FROM Custom_Child " & _
                            " WHERE Custom_Child.Entity_Type=1" & _
                            " AND Custom_Child.Client_Id=?" & _
                            " AND Custom_Child.Client_Number=" & CStr(ContactNo) & ")"
                End If
            End If

            oOleDar.SelectCommand = oOleCom

            ' Fill maps columns by name into the "Videos" table, so the aliases above must match
            ' that table's columns.
            oOleDar.Fill(dsBPView.Tables("Videos"))


            ' The history query reuses the same command object, so its one placeholder is still
            ' bound to the customer id added earlier.
            If CustomerId <> "" Then  ' load rental history
                oOleCom.CommandText = _
                        "SELECT Client_Id as CustomerId, " & _
                        "Client_Number as ContactNo, " & _
                        "Text1 as VideoId, Date1 as RentalDate," & _
                        " Date2 as DueDate, Date3 as ReturnDate " & _
                        "FROM Custom_Child " & _
                        "WHERE App_Id='PELRAVEL_BPViewPlugins' AND " & _
                        "Entity_Type=1" & _
                        " AND Client_Id=?" & _
                        " AND " & _
                        "Client_Number=" & CStr(ContactNo)


                oOleDar.SelectCommand = oOleCom
                oOleDar.Fill(dsBPView.Tables("RentalHistory"))
            End If


            LoadVideos = dsBPView
        Catch ex As Exception
            ' There is no Finally here. The data adapter opens the closed connection for each Fill
            ' and closes it again afterwards.
            LoadVideos = Nothing
        End Try
    End Function

    Public Function Open(Optional ByVal UID As String = "", _
                         Optional ByVal Pwd As String = "") As Boolean _
                         Implements IDataAccess.Open

        ' Builds the connection string, tests the connection, and then probes for the marker row
        ' and the C_Genre table to set the two flags.
        m_User = UID
        m_Pwd = Pwd

        Dim sSQL As String
        Dim oOleCom As OdbcCommand
        Dim oOleCon As OdbcConnection

        Dim sDBName As String = _
            m_DaMgr.MaxApp.GetCurrentDbName()
        ' The DSN is the current database name with its spaces removed. For example, "My Videos"
        ' becomes "DSN=MyVideos", and ";UID=..." and ";PWD=..." are appended only when those
        ' values are non-empty.
        m_ConnStr = "DSN=" & sDBName.Replace(" ", "")

        If UID <> "" Then
            m_ConnStr &= ";UID=" & UID
        End If

        If Pwd <> "" Then
            m_ConnStr &= ";PWD=" & Pwd
        End If

        oOleCon = New OdbcConnection(m_ConnStr)
        oOleCom = New OdbcCommand("", oOleCon)

        Try

            ' If the connection cannot be opened, the outer Catch returns False, clears both flags
            ' and records the message in the shared LastError.
            oOleCon.Open()


            ' Once connected, a failing probe still lets Open return True. A failure here leaves
            ' the genre table marked as absent and stores the message in LastError.
            Try
                sSQL = "SELECT Count(*) FROM Custom_Independent" & _
 " WHERE App_Id='PELRAVEL_BPViewPlugins_Sys' AND Custom_Id='PELRAVEL_BPViewPlugins_Sys'"
                oOleCom.CommandText = sSQL
                ' A count of zero means the install marker was never written.
                If Convert.ToInt32(oOleCom.ExecuteScalar) = 0 Then
                    m_Inited = False
                Else
                    m_Inited = True
                End If

                sSQL = "SELECT count(*) FROM C_Genre"
                oOleCom.CommandText = sSQL
                ' COUNT(*) is never negative, so the genre flag ends up False only through the
                ' Catch below, when querying C_Genre fails.
                If (Convert.ToInt32(oOleCom.ExecuteScalar)) < 0 Then
                    m_UDF_Created = False
                Else
                    m_UDF_Created = True
                End If
                Open = True
            Catch ex As Exception
                m_UDF_Created = False
                DataAccessMgr.LastError = ex.Message
                Open = True
            End Try

        Catch ex As Exception
            m_Inited = False
            m_UDF_Created = False
            DataAccessMgr.LastError = ex.Message
            Open = False
        Finally
            oOleCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Nothing to release, because each method opens and closes its own connection.
    ''' </summary>
    Public Sub Close() Implements IDataAccess.Close

    End Sub

    Public Function CreateVideoDataRow() As DataRow _
                                            Implements IDataAccess.CreateVideoDataRow
        ' Each call builds a new table from the manager and takes a detached row from it, which
        ' carries the video column schema.
        CreateVideoDataRow = m_DaMgr.CreateVideoDataTable.NewRow
    End Function

    Public ReadOnly Property UDF_Created() As Boolean _
            Implements IDataAccess.UDF_Created
        Get
            ' Reflects the probe in Open or the result of CreateUserDefinedField.
            UDF_Created = m_UDF_Created
        End Get
    End Property

    Public ReadOnly Property BPView_Initialized() As Boolean _
            Implements IDataAccess.BPView_Initialized
        Get
            ' Reflects the marker row, as probed by Open or changed by install and uninstall.
            BPView_Initialized = m_Inited
        End Get
    End Property

    Public Function InstallBPViewData(ByVal DataFile As String) As Boolean _
                             Implements IDataAccess.InstallBPViewData

        ' Loads an XML file with "Pricing" and "Videos" tables, inserts its prices and videos
        ' (with genres when C_Genre exists), then writes the marker row and sets m_Inited.
        Dim oOleCon As New OdbcConnection(m_ConnStr)
        Dim oBPViewDataSet As New DataSet
        Dim sSQL As String


        Try
            ' The genre flag is read once, so every row in this run takes the same genre path.
            Dim bIsUDFCreated As Boolean = m_UDF_Created

            ' The file is read before any connection opens, so an unreadable file returns False
            ' without touching the database.
            oBPViewDataSet.ReadXml(DataFile)

            oOleCon.Open()
            Dim oOleCmd As New OdbcCommand
            oOleCmd.Connection = oOleCon

            sSQL = "INSERT INTO Custom_Independent " & _
                "(App_Id,Custom_Id,Custom_Number," & _
                "Currency1,Currency2,Currency3,Currency4,Text1) " & _
                "VALUES ('PELRAVEL_BPViewPlugins_Price', ?, 0, ?, ?, ?, ?, ?)"
            Dim oOleCmdPrice As New OdbcCommand(sSQL, oOleCon)
            ' Parameters are declared once in placeholder order, and only their values are reset
            ' for each row.
            oOleCmdPrice.Parameters.Add("@Category", Odbc.OdbcType.VarChar)
            oOleCmdPrice.Parameters.Add("@Day1", Odbc.OdbcType.Decimal)
            oOleCmdPrice.Parameters.Add("@Day2", Odbc.OdbcType.Decimal)
            oOleCmdPrice.Parameters.Add("@Day3", Odbc.OdbcType.Decimal)
            oOleCmdPrice.Parameters.Add("@Day4", Odbc.OdbcType.Decimal)
            oOleCmdPrice.Parameters.Add("@Day5", Odbc.OdbcType.VarChar)

            For Each PricingRow As DataRow In _
                    oBPViewDataSet.Tables("Pricing").Rows
                oOleCmdPrice.Parameters("@Category").Value = Convert.ToString(PricingRow("Category"))
                ' The invariant culture makes parsing independent of the machine locale. For
                ' example, "4.50" reads as 4.50 even where the comma is the decimal mark.
                oOleCmdPrice.Parameters("@Day1").Value = Convert.ToDecimal(PricingRow("Day1"), System.Globalization.CultureInfo.InvariantCulture)
                oOleCmdPrice.Parameters("@Day2").Value = Convert.ToDecimal(PricingRow("Day2"), System.Globalization.CultureInfo.InvariantCulture)
                oOleCmdPrice.Parameters("@Day3").Value = Convert.ToDecimal(PricingRow("Day3"), System.Globalization.CultureInfo.InvariantCulture)
                oOleCmdPrice.Parameters("@Day4").Value = Convert.ToDecimal(PricingRow("Day4"), System.Globalization.CultureInfo.InvariantCulture)
                ' Day5 is kept as text, matching the text column that LoadPricing parses it back
                ' from.
                oOleCmdPrice.Parameters("@Day5").Value = Convert.ToString(PricingRow("Day5"))
                oOleCmdPrice.ExecuteNonQuery()
            Next PricingRow

            sSQL = "INSERT INTO Custom_Independent " & _
                "(App_Id, Custom_Id, Custom_Number, Name, " & _
                "Text1, Number1, Text2, Text4, Number2) " & _
                "VALUES ('PELRAVEL_BPViewPlugins_Video', " & _
                "?, 0, ?, ?, ?, " & _
                "?, ?, 1)"


            Dim oOleCmdVideo As New OdbcCommand(sSQL, oOleCon)
            oOleCmdVideo.Parameters.Add("@VideoId", Odbc.OdbcType.VarChar)
            oOleCmdVideo.Parameters.Add("@Title", Odbc.OdbcType.VarChar)
            oOleCmdVideo.Parameters.Add("@Director", Odbc.OdbcType.VarChar)
            oOleCmdVideo.Parameters.Add("@Year", Odbc.OdbcType.Int)
            oOleCmdVideo.Parameters.Add("@Rating", Odbc.OdbcType.VarChar)
            oOleCmdVideo.Parameters.Add("@Category", Odbc.OdbcType.VarChar)

            sSQL = "INSERT INTO C_Genre (Client_Id,Contact_Number,C_Genre) VALUES (?,0,?)"
            Dim oOleCmdGenre As New OdbcCommand(sSQL, oOleCon)
            oOleCmdGenre.Parameters.Add("@VideoId", Odbc.OdbcType.VarChar)
            oOleCmdGenre.Parameters.Add("@Genre", Odbc.OdbcType.VarChar)

            For Each VideoRow As DataRow In _
                    oBPViewDataSet.Tables("Videos").Rows
                ' The XML column is named Video_Id, not VideoId as in the DataRows used elsewhere
                ' in this class.
                oOleCmdVideo.Parameters("@VideoId").Value = VideoRow("Video_Id")
                oOleCmdVideo.Parameters("@Title").Value = VideoRow("Title")
                oOleCmdVideo.Parameters("@Director").Value = VideoRow("Director")
                oOleCmdVideo.Parameters("@Year").Value = VideoRow("Year")
                oOleCmdVideo.Parameters("@Rating").Value = VideoRow("Rating")
                oOleCmdVideo.Parameters("@Category").Value = VideoRow("Category")
                ' Row counts are not checked. A failing insert throws and stops the loop: rows
                ' already inserted remain, the method returns False, and the marker is not
                ' written.
                oOleCmdVideo.ExecuteNonQuery()

                If bIsUDFCreated Then
                    oOleCmdGenre.Parameters("@VideoId").Value = VideoRow("Video_Id")
                    oOleCmdGenre.Parameters("@Genre").Value = VideoRow("Genre")
                    oOleCmdGenre.ExecuteNonQuery()
                End If


            Next VideoRow


            ' The marker row goes in last, so it exists only after every price and video was
            ' inserted. Open looks for this row to set m_Inited.
            sSQL = "INSERT INTO Custom_Independent" & _
            " (App_Id, Custom_Id, Custom_Number) " & _
            " VALUES ('PELRAVEL_BPViewPlugins_Sys','PELRAVEL_BPViewPlugins_Sys',0)"
            oOleCmd.CommandText = sSQL
            oOleCmd.ExecuteNonQuery()


            m_Inited = True
            InstallBPViewData = True
        Catch ex As Exception
            InstallBPViewData = False
        Finally
            oOleCon.Close()
        End Try
    End Function

    Public Function UninstallBPViewData() As Boolean _
        Implements IDataAccess.UninstallBPViewData
        ' Deletes genres, rentals, videos, prices and finally the marker row, then clears
        ' m_Inited.
        Dim oOleCon As New OdbcConnection(m_ConnStr)
        Dim sSQL As String
        Try
            Dim bIsUDFCreated As Boolean = m_UDF_Created
            oOleCon.Open()

            Dim oOleCmd As New OdbcCommand
            oOleCmd.Connection = oOleCon

            ' This DELETE has no WHERE clause, so it removes every row in C_Genre, not only the
            ' video genres.
            If bIsUDFCreated Then
                sSQL = "DELETE FROM C_Genre"
                oOleCmd.CommandText = sSQL
                oOleCmd.ExecuteNonQuery()
            End If


            sSQL = "DELETE FROM Custom_Child" & _
            " WHERE App_Id='PELRAVEL_BPViewPlugins'"
            oOleCmd.CommandText = sSQL
            oOleCmd.ExecuteNonQuery()

            sSQL = "DELETE FROM Custom_Independent" & _
             " WHERE App_Id='PELRAVEL_BPViewPlugins_Video'"
            oOleCmd.CommandText = sSQL
            oOleCmd.ExecuteNonQuery()

            sSQL = "DELETE FROM Custom_Independent" & _
            " WHERE App_Id='PELRAVEL_BPViewPlugins_Price'"
            oOleCmd.CommandText = sSQL
            oOleCmd.ExecuteNonQuery()

            sSQL = "DELETE FROM Custom_Independent" & _
            " WHERE App_Id='PELRAVEL_BPViewPlugins_Sys' AND Custom_Id='PELRAVEL_BPViewPlugins_Sys'"
            oOleCmd.CommandText = sSQL
            oOleCmd.ExecuteNonQuery()

            ' Reached only when every delete ran without throwing. Otherwise m_Inited keeps its
            ' value and the method returns False.
            m_Inited = False

            UninstallBPViewData = True
        Catch ex As Exception
            UninstallBPViewData = False
        Finally
            oOleCon.Close()
        End Try

    End Function

    Public Function LoadGenre() As DataTable Implements IDataAccess.LoadGenre
        ' Taken straight from the manager; no ODBC query is made here.
        Return m_DaMgr.LoadGenre
    End Function

    Public Function LoadRating() As DataTable Implements IDataAccess.LoadRating
        Return m_DaMgr.LoadRating
    End Function

    Public Function CreateUserDefinedField() As Boolean Implements IDataAccess.CreateUserDefinedField
        ' The manager's result replaces the flag, so the genre handling in later calls follows it.
        m_UDF_Created = m_DaMgr.CreateUserDefinedField
        Return m_UDF_Created
    End Function
End Class
