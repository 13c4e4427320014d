' Implements the video rental data layer on top of MaAccessLib business objects. Videos, pricing
' rows and an install marker are CustomIndependent records told apart by App_Id, each rental is a
' CustomChild record, and the optional Genre value is a Detail record keyed by video id. Open must
' run first, because it creates the MaHost, obtains the login string that every CreateObject call
' passes, and caches whether the marker and the Genre field definition exist. Check-out inserts a
' rental row and sets the video's status in Number2, and check-in stamps the return date and sets
' it back. Loads copy records into DataSets and DataTables built by DataAccessMgr, and install and
' uninstall bulk-create or bulk-remove the records of these App_Ids.
Imports System
Imports MaAccessLib

''' <summary>
''' Every record access goes through m_MaHost and m_LoginStr, so any member other than the
''' constructor, Close and the two read-only properties depends on a successful Open.
''' </summary>
Public Class COM_Da
    Implements IDataAccess

    Private m_User As String
    Private m_Pwd As String

    ''' <summary>
    ''' Set by Open or CreateUserDefinedField when a "Genre" DetailDefs entry is found. Every Genre
    ''' read or write is skipped while it is False, and m_UDF_TypeId is then left unset.
    ''' </summary>
    Private m_UDF_Created As Boolean
    Private m_UDF_TypeId As Integer

    ''' <summary>
    ''' Mirrors whether a "PELRAVEL_BPViewPlugins_Sys" record exists. Open, install and uninstall
    ''' keep it in step.
    ''' </summary>
    Private m_Inited As Boolean

    ''' <summary>
    ''' Supplies helpers shared with other data access code: serial numbers, ODBC date strings,
    ''' DataTable and DataSet shapes, the engine type and the Genre field creation.
    ''' </summary>
    Private m_DaMgr As DataAccessMgr
    Private m_MaHost As MaHost
    ''' <summary>
    ''' Filled by DBLoginCheck during Open and passed unchanged to every CreateObject call
    ''' afterwards.
    ''' </summary>
    Private m_LoginStr As Object

    Public Sub New(ByVal DaMgr As DataAccessMgr)
        m_DaMgr = DaMgr
    End Sub

    Public Function CheckIn(ByVal VideoId As String, ByVal CheckInDate As Date) As Boolean Implements IDataAccess.CheckIn
        ' Returns False without changing anything when the host cannot create the object.
        Dim CC As CustomChild = m_MaHost.CreateObject("CustomChild", m_LoginStr)

        If CC Is Nothing Then
            Return False
        End If

        'Searching the M2K database to find out the latest rencord of the video has not been checked in the DB.
        CC.Clear()
        CC.App_Id = "PELRAVEL_BPViewPlugins"
        CC.Entity_Type = 1
        CC.Text1 = VideoId
        ' The filter sets Text1 to the video id, Entity_Type to 1 and Date3 to an empty value, so
        ' the select is expected to match the video's rental rows that carry no return date yet.
        CC.Date3 = ""

        If Not CC.Select(0) Then
            Return False
        End If
        ' Every matching row gets the same return date, not just the first. The first failed
        ' update closes the select and returns False, leaving earlier rows already stamped.
        Do
            CC.Date3 = m_DaMgr.GetODBCDateTimeString(CheckInDate)
            If Not CC.Update Then
                CC.EndSelect()
                Return False
            End If
        Loop While CC.GetNext()
        CC.EndSelect()

        ' The video's status changes only after all of its rental rows are stamped. If the video
        ' record is then missing or fails to update, False comes back while the rental rows keep
        ' their return dates.
        Dim CI As CustomIndependent = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)

        If CI Is Nothing Then
            Return False
        End If

        CI.Clear()
        CI.App_Id = "PELRAVEL_BPViewPlugins_Video"
        CI.Custom_Id = VideoId
        CI.Custom_Number = 0

        If CI.Select(1) Then
            CI.Number2 = VideoStatus.CHECK_IN
            If Not CI.Update Then
                Return False
            End If
        Else
            Return False
        End If
        Return True
    End Function

    Public Function CheckOut(ByVal VideoId As String, ByVal CustomerId As String, ByVal ContactNo As Short, ByVal CheckOutDate As Date, ByVal DaysOfRental As Integer) As Boolean Implements IDataAccess.CheckOut
        Dim DueDate As Date
        Dim CC As CustomChild
        Dim CI As CustomIndependent

        ' The due date is the check-out date plus the rental days. For example, three days of
        ' rental on a check-out at noon gives a due date three days later at noon.
        DueDate = CheckOutDate.AddDays(DaysOfRental)

        CC = m_MaHost.CreateObject("CustomChild", m_LoginStr)
        If CC Is Nothing Then
            Return False
        End If

        CI = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)
        If CI Is Nothing Then
            Return False
        End If

        'Insert new record into M2K database to indicate the video is rented by the customer.
        CC.Clear()
        CC.App_Id = "PELRAVEL_BPViewPlugins"
        ' Each rental row gets a fresh serial number from DataAccessMgr as its key, so repeated
        ' rentals of one video never collide.
        CC.Custom_Id = m_DaMgr.GetSerialNo()
        CC.Custom_Number = 0
        CC.Entity_Type = 1
        CC.Client_Id = CustomerId
        CC.Client_Number = ContactNo
        'Put VideoId, CheckOutDate and DueDate of the video into the record
        CC.Text1 = VideoId
        ' Dates are stored as ODBC date-time strings, the same form that CheckIn writes and that
        ' LoadVideos and GetVideoCheckOutInfo parse back.
        CC.Date1 = m_DaMgr.GetODBCDateTimeString(CheckOutDate)
        CC.Date2 = m_DaMgr.GetODBCDateTimeString(DueDate)

        'Set CheckFlag to 0 indicate the video is checked out
        CI.Clear()
        CI.App_Id = "PELRAVEL_BPViewPlugins_Video"
        CI.Custom_Id = VideoId
        CI.Custom_Number = 0
        ' The video is looked up before anything is written, so an unknown video id returns False
        ' with no rental row inserted.
        If CI.Select(1) Then
            CI.Number2 = VideoStatus.CHECK_OUT
        Else
            Return False
        End If
        ' The insert runs before the status update. If the update then fails, the rental row stays
        ' in the database while the video still shows its old status.
        If CC.Insert Then
            If Not CI.Update() Then
                Return False
            End If
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Expects a row shaped like CreateVideoDataRow, with VideoId, Title, Director, Year, Rating,
    ''' Category and Genre columns.
    ''' </summary>
    Public Function AddVideo(ByVal VideoDataRow As System.Data.DataRow) As Boolean Implements IDataAccess.AddVideo
        Dim I As CustomIndependent
        Dim D As Detail

        D = m_MaHost.CreateObject("Detail", m_LoginStr)
        I = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)

        If I Is Nothing Or D Is Nothing Then
            Return False
        End If

        I.Clear()
        I.App_Id = "PELRAVEL_BPViewPlugins_Video"
        I.Custom_Id = VideoDataRow("VideoId")
        I.Custom_Number = 0
        I.Name = VideoDataRow("Title")
        I.Text1 = VideoDataRow("Director")
        I.Number1 = VideoDataRow("Year")
        I.Text2 = VideoDataRow("Rating")
        I.Text4 = VideoDataRow("Category")
        ' A new video always starts as checked in, whatever CheckFlag the row carries.
        I.Number2 = VideoStatus.CHECK_IN

        D.Clear()
        D.Client_Id = VideoDataRow("VideoId")
        D.Contact_Number = 0
        ' The & "" idiom turns a DBNull Genre into an empty string before it is stored.
        D.AlphaNumericCol = VideoDataRow("Genre") & ""
        D.Type_Id = m_UDF_TypeId

        If I.Insert() = False Then
            Return False
        End If
        ' The video record is inserted first. When the Genre field exists and the Detail insert
        ' fails, the video stays inserted and the method still returns False.
        If m_UDF_Created Then
            If D.Insert() = False Then
                Return False
            End If
        End If
        Return True
    End Function

    Public Function UpdateVideo(ByVal VideoDataRow As System.Data.DataRow) As Boolean Implements IDataAccess.UpdateVideo
        Dim I As CustomIndependent
        Dim D As Detail

        D = m_MaHost.CreateObject("Detail", m_LoginStr)
        I = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)

        If I Is Nothing Or D Is Nothing Then
            Return False
        End If

        I.Clear()
        I.App_Id = "PELRAVEL_BPViewPlugins_Video"
        I.Custom_Id = VideoDataRow("VideoId")
        I.Custom_Number = 0
        ' Only descriptive fields are overwritten here. Number2 is not touched, so editing a video
        ' keeps its checked-in or checked-out status.
        If I.Select(1) Then
            I.Name = VideoDataRow("Title")
            I.Text1 = VideoDataRow("Director")
            I.Number1 = VideoDataRow("Year")
            I.Text2 = VideoDataRow("Rating")
            I.Text4 = VideoDataRow("Category")
            If I.Update() = False Then
                Return False
            End If
            I.EndSelect()
        Else
            Return False
        End If

        If m_UDF_Created Then
            'The data of userdefined field is updated
            D.Clear()
            D.Client_Id = VideoDataRow("VideoId")
            D.Contact_Number = 0
            ' When the video has no Genre detail yet, for example because it was added before the
            ' Genre field existed, one is inserted instead of updated.
            If D.Select(1) Then
                D.AlphaNumericCol = VideoDataRow("Genre") & ""
                If D.Update() = False Then
                    Return False
                End If
            Else
                D.Clear()
                D.Client_Id = VideoDataRow("VideoId")
                D.Contact_Number = 0
                D.AlphaNumericCol = VideoDataRow("Genre") & ""
                D.Type_Id = m_UDF_TypeId

                If D.Insert() = False Then
                    Return False
                End If
            End If
        End If

        Return True

    End Function

    Public Function DeleteVideo(ByVal VideoId As String) As Boolean Implements IDataAccess.DeleteVideo
        Dim CC As CustomChild
        Dim CI As CustomIndependent
        Dim D As Detail

        D = m_MaHost.CreateObject("Detail", m_LoginStr)
        CI = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)
        CC = m_MaHost.CreateObject("CustomChild", m_LoginStr)

        If CC Is Nothing Or CI Is Nothing Or D Is Nothing Then
            Return False
        End If

        CI.Clear()
        D.Clear()
        CC.Clear()
        ' Rental rows are matched on App_Id and Text1 only, with no Entity_Type filter, so every
        ' rental row naming this video is removed.
        CC.App_Id = "PELRAVEL_BPViewPlugins"
        CC.Text1 = VideoId

        CI.App_Id = "PELRAVEL_BPViewPlugins_Video"
        CI.Custom_Id = VideoId
        CI.Custom_Number = 0

        D.Client_Id = VideoId
        D.Contact_Number = 0

        ' Rentals go first, then the Genre detail, then the video itself. A failure part way
        ' returns False with the earlier deletions already done.
        If CC.Select(0) Then
            Do
                If CC.Delete() = False Then
                    Return False
                End If
            Loop While CC.GetNext()
        End If

        If m_UDF_Created Then
            If D.Select(1) Then
                If D.Delete() = False Then
                    Return False
                End If
            End If
        End If

        If CI.Select(1) Then
            If CI.Delete = False Then
                Return False
            End If
        End If

        ' A video id with no records at all still returns True, since each delete step is skipped
        ' when its select finds nothing.
        Return True
    End Function

    Public Function GetVideo(ByVal VideoId As String) As System.Data.DataRow Implements IDataAccess.GetVideo
        Dim I As CustomIndependent
        Dim D As Detail
        Dim R As DataRow

        ' The row comes from a fresh Videos table, so Genre keeps its default when there is no
        ' Genre field or detail record.
        R = CreateVideoDataRow()

        D = m_MaHost.CreateObject("Detail", m_LoginStr)
        I = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)

        If I Is Nothing Or D Is Nothing Then
            Return Nothing
        End If

        I.Clear()
        D.Clear()
        I.App_Id = "PELRAVEL_BPViewPlugins_Video"
        I.Custom_Id = VideoId
        I.Custom_Number = 0

        D.Client_Id = VideoId
        D.Contact_Number = 0

        If I.Select(1) Then
            R("VideoId") = VideoId
            R("Title") = I.Name
            R("Director") = I.Text1
            R("Year") = I.Number1
            R("Rating") = I.Text2
            R("Category") = I.Text4
            R("CheckFlag") = I.Number2
            I.EndSelect()
        Else
            ' Nothing, not an empty row, signals an unknown video id.
            Return Nothing
        End If

        If m_UDF_Created Then
            If D.Select(1) Then
                R("Genre") = D.AlphaNumericCol
            End If
        End If
        D.EndSelect()

        Return R
    End Function

    Public Function GetVideoCheckOutInfo(ByVal VideoId As String, ByRef RentalDate As Date, ByRef DueDate As String, ByRef CuId As String, ByRef CuNo As Short) As Boolean Implements IDataAccess.GetVideoCheckOutInfo
        Dim CC As CustomChild

        CC = m_MaHost.CreateObject("CustomChild", m_LoginStr)

        CC.Clear()
        CC.App_Id = "PELRAVEL_BPViewPlugins"
        CC.Entity_Type = 1
        CC.Text1 = VideoId
        ' Sorting on Date1 descending makes the single-row select return the rental with the
        ' latest check-out date.
        CC.SetSortOrder("Date1 Desc")
        If (CC.Select(1) = False) Then
            Return False
        End If

        ' A return date beginning with "1900-01-01" is read as "still rented". For example, Date3
        ' "1900-01-01 00:00:00" fills the ByRef outputs and returns True, while any real return
        ' date returns False and leaves them untouched.
        If CC.Date3.Substring(0, 10) = "1900-01-01" Then
            RentalDate = CC.Date1
            DueDate = CC.Date2
            CuId = CC.Client_Id
            CuNo = CC.Client_Number
            Return True
        Else
            Return False
        End If
    End Function

    Public Function LoadPricing() As System.Data.DataTable Implements IDataAccess.LoadPricing
        Dim CI As CustomIndependent
        Dim R As System.Data.DataRow
        Dim PT As System.Data.DataTable

        CI = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)

        If CI Is Nothing Then
            Return Nothing
        End If

        CI.Clear()
        CI.App_Id = "PELRAVEL_BPViewPlugins_Price"
        ' With no pricing rows, Nothing is returned rather than an empty table.
        If CI.Select(0) = False Then
            Return Nothing
        End If

        PT = m_DaMgr.CreatePricingDataTable

        ' Each price record becomes one row, keyed by category in Custom_Id, with day one to four
        ' prices read from Currency1 to Currency4.
        Do
            R = PT.NewRow
            R("Category") = CI.Custom_Id
            R("Day1") = CI.Currency1
            R("Day2") = CI.Currency2
            R("Day3") = CI.Currency3
            R("Day4") = CI.Currency4
            ' Day5 is stored as text in Text1, written with Convert.ToString at install from the
            ' data file's invariant text, so it is read back with the invariant culture.
            R("Day5") = Convert.ToDecimal(CI.Text1, System.Globalization.CultureInfo.InvariantCulture)
            PT.Rows.Add(R)
        Loop While CI.GetNext()

        CI.EndSelect()

        Return PT
    End Function

    Public Function LoadVideos(Optional ByVal CustomerId As String = "", Optional ByVal ContactNo As Short = 0) As System.Data.DataSet Implements IDataAccess.LoadVideos
        'Retrieve Videos from database based on their cutomer id and contract number.
        '    CC_BPView objects linked to the customer and contract number.
        Dim CI_Custom As CustomIndependent
        Dim CC_BPView As CustomChild
        Dim DS_BPView As System.Data.DataSet
        Dim DT_Videos As System.Data.DataTable
        Dim DT_RentalHistory As System.Data.DataTable
        Dim DR As System.Data.DataRow

        DS_BPView = m_DaMgr.CreateBPViewDataSet
        CI_Custom = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)
        CC_BPView = m_MaHost.CreateObject("CustomChild", m_LoginStr)
        Dim D As Detail = m_MaHost.CreateObject("Detail", m_LoginStr)

        If CC_BPView Is Nothing Or CI_Custom Is Nothing Or D Is Nothing Then
            Return Nothing
        End If

        DT_Videos = DS_BPView.Tables("Videos")
        DT_RentalHistory = DS_BPView.Tables("RentalHistory")

        ' An empty CustomerId loads every video. A customer id loads only that customer's rented
        ' videos, plus one history row per rental.
        If CustomerId <> "" Then
            CC_BPView.Clear()
            CC_BPView.App_Id = "PELRAVEL_BPViewPlugins"
            CC_BPView.Entity_Type = 1
            CC_BPView.Client_Id = CustomerId
            CC_BPView.Client_Number = ContactNo

            ' A customer with no rentals gets Nothing, not an empty DataSet.
            If CC_BPView.Select(0) = False Then
                Return Nothing
            End If
            Do
                CI_Custom.Clear()
                CI_Custom.App_Id = "PELRAVEL_BPViewPlugins_Video"
                CI_Custom.Custom_Id = CC_BPView.Text1
                ' When any rental points at a video record that no longer exists, the whole load
                ' gives up and returns Nothing.
                If CI_Custom.Select(1) = False Then
                    CC_BPView.EndSelect()
                    Return Nothing
                End If

                ' Rows.Find needs a primary key on the Videos table, keyed by VideoId. A video
                ' rented three times is added once, while all three rentals still get history
                ' rows.
                If DT_Videos.Rows.Find(CI_Custom.Custom_Id) Is Nothing Then
                    'Add record to Videos table
                    DR = DT_Videos.NewRow
                    DR("VideoId") = CI_Custom.Custom_Id
                    DR("Title") = CI_Custom.Name
                    DR("Director") = CI_Custom.Text1
                    DR("Year") = CI_Custom.Number1
                    DR("Rating") = CI_Custom.Text2
                    DR("Category") = CI_Custom.Text4
                    DR("CheckFlag") = CI_Custom.Number2

                    If m_UDF_Created Then
                        D.Clear()
                        D.Client_Id = CI_Custom.Custom_Id
                        D.Contact_Number = 0
                        If D.Select(1) Then
                            DR("Genre") = D.AlphaNumericCol
                        End If
                        D.EndSelect()
                    End If

                    DT_Videos.Rows.Add(DR)
                End If
                CI_Custom.EndSelect()

                DR = DT_RentalHistory.NewRow
                DR("CustomerId") = CC_BPView.Client_Id
                DR("ContactNo") = CC_BPView.Client_Number
                DR("VideoId") = CC_BPView.Text1
                DR("RentalDate") = Convert.ToDateTime(CC_BPView.Date1)
                DR("DueDate") = Convert.ToDateTime(CC_BPView.Date2)
                ' Rentals not yet returned carry the stored Date3 value through unchanged, so a
                ' still-rented video shows the 1900-01-01 return date that GetVideoCheckOutInfo
                ' treats as outstanding.
                DR("ReturnDate") = Convert.ToDateTime(CC_BPView.Date3)

                DT_RentalHistory.Rows.Add(DR)
            Loop While CC_BPView.GetNext
            CC_BPView.EndSelect()
        Else
            'Load all Videos
            CI_Custom.Clear()
            CI_Custom.App_Id = "PELRAVEL_BPViewPlugins_Video"
            If CI_Custom.Select(0) = False Then
                Return Nothing
            End If
            ' Unlike the customer path, every video record appears here, whatever its status.
            Do
                DR = DT_Videos.NewRow
                DR("VideoId") = CI_Custom.Custom_Id
                DR("Title") = CI_Custom.Name
                DR("Director") = CI_Custom.Text1
                DR("Year") = CI_Custom.Number1
                DR("Rating") = CI_Custom.Text2
                DR("Category") = CI_Custom.Text4
                DR("CheckFlag") = CI_Custom.Number2

                If m_UDF_Created Then
                    D.Clear()
                    D.Client_Id = CI_Custom.Custom_Id
                    D.Contact_Number = 0
                    If D.Select(1) Then
                        DR("Genre") = D.AlphaNumericCol
                    End If
                    D.EndSelect()
                End If

                DT_Videos.Rows.Add(DR)
            Loop While CI_Custom.GetNext
            CI_Custom.EndSelect()
        End If

        Return DS_BPView
    End Function

    Public Function Open(Optional ByVal UID As String = "", Optional ByVal Pwd As String = "") As Boolean Implements IDataAccess.Open
        'Open M2K database.
        '    To simply the implementation, the database must be M2K database and not Px database
        Dim CI As CustomIndependent
        Dim DD As DetailDefs

        m_User = UID
        m_Pwd = Pwd

        ' MaAccess objects are not used on Pervasive databases, so Open fails early with LastError
        ' set before any host is created.
        If m_DaMgr.QueryDBEngineType = DataAccessMgr.DBEngineType.Pervasive Then
            DataAccessMgr.LastError = "MaAccess is not supported by Pervasive database!"
            Return False
        End If

        m_MaHost = New MaHost
        ' The DSN is "MAS_" plus the current database name with spaces removed. For example, a
        ' database named "My Company" gives "DSN=MAS_MyCompany".
        m_MaHost.Init("BPView", "DSN=MAS_" & m_DaMgr.MaxApp.GetCurrentDbName.Replace(" ", ""), 32, "", "")

        ' A failed login returns False with m_Inited and the Genre flags left at their earlier
        ' values.
        If Not m_MaHost.DBLoginCheck("", UID, Pwd, m_LoginStr) Then
            DataAccessMgr.LastError = "Error in UID/PWD!"
            Return False
        End If

        'Set m_Inited to true to indicate install module
        CI = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)

        If CI Is Nothing Then
            Return False
        End If

        CI.Clear()
        CI.App_Id = "PELRAVEL_BPViewPlugins_Sys"
        ' Only the presence of a "_Sys" record is checked, not its content. That record is the one
        ' InstallBPViewData writes last and UninstallBPViewData removes last.
        If CI.Select(0) Then
            m_Inited = True
        Else
            m_Inited = False
        End If
        CI.EndSelect()

        DD = m_MaHost.CreateObject("DetailDefs", m_LoginStr)

        If DD Is Nothing Then
            Return False
        End If

        DD.Clear()
        DD.Client_Type = 512
        DD.Code_Id = 0
        DD.Description = "Genre"

        ' The Genre field is found by type, code and description. When it is missing, later calls
        ' skip every Genre read and write rather than failing.
        If DD.Select(0) Then
            m_UDF_TypeId = DD.Type_Id
            m_UDF_Created = True
        Else
            m_UDF_Created = False
        End If

        DD.EndSearch()

        Return True
    End Function

    Public Sub Close() Implements IDataAccess.Close
    End Sub

    Public Function CreateVideoDataRow() As System.Data.DataRow Implements IDataAccess.CreateVideoDataRow
        'Create a new DataRow of Videos table and return

        CreateVideoDataRow = m_DaMgr.CreateVideoDataTable.NewRow

    End Function

    Public ReadOnly Property UDF_Created() As Boolean Implements IDataAccess.UDF_Created
        Get
            Return m_UDF_Created
        End Get
    End Property

    Public ReadOnly Property BPView_Initialized() As Boolean Implements IDataAccess.BPView_Initialized
        Get
            Return m_Inited
        End Get
    End Property

    Public Function InstallBPViewData(ByVal DataFile As String) As Boolean Implements IDataAccess.InstallBPViewData
        'Read sample data from xml file and insert it into M2K database
        '    Create a new record in system table PELRAVEL_BPViewPlugins_Sys to indicate 
        '    BPView video rental module is installed
        Dim DS_Data As System.Data.DataSet
        Dim CI_P1 As CustomIndependent
        Dim CC_P2 As CustomChild
        Dim DR_Pricing, DR_Video As System.Data.DataRow
        Dim D As Detail

        DS_Data = New System.Data.DataSet
        CI_P1 = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)
        CC_P2 = m_MaHost.CreateObject("CustomChild", m_LoginStr)
        D = m_MaHost.CreateObject("Detail", m_LoginStr)

        Try
            ' Any exception, such as a missing file, a missing table or a value that cannot be
            ' converted, returns False. Records already inserted by then stay in the database, and
            ' m_Inited stays False.
            DS_Data.ReadXml(DataFile)

            For Each DR_Pricing In DS_Data.Tables("Pricing").Rows
                CI_P1.Clear()
                CI_P1.App_Id = "PELRAVEL_BPViewPlugins_Price"
                CI_P1.Custom_Id = DR_Pricing("Category")
                CI_P1.Custom_Number = 0
                CI_P1.Currency1 = Convert.ToDecimal(DR_Pricing("Day1"), System.Globalization.CultureInfo.InvariantCulture)
                CI_P1.Currency2 = Convert.ToDecimal(DR_Pricing("Day2"), System.Globalization.CultureInfo.InvariantCulture)
                CI_P1.Currency3 = Convert.ToDecimal(DR_Pricing("Day3"), System.Globalization.CultureInfo.InvariantCulture)
                CI_P1.Currency4 = Convert.ToDecimal(DR_Pricing("Day4"), System.Globalization.CultureInfo.InvariantCulture)
                CI_P1.Text1 = Convert.ToString(DR_Pricing("Day5"))
                ' Insert results are not checked here, so a row that the database rejects does not
                ' stop the install.
                CI_P1.Insert()
            Next

            For Each DR_Video In DS_Data.Tables("Videos").Rows
                CI_P1.Clear()
                CI_P1.App_Id = "PELRAVEL_BPViewPlugins_Video"
                ' The data file names its id column "Video_Id", while the DataRows used elsewhere
                ' in this class use "VideoId".
                CI_P1.Custom_Id = DR_Video("Video_Id")
                CI_P1.Custom_Number = 0
                CI_P1.Name = DR_Video("Title")
                CI_P1.Text1 = DR_Video("Director") & ""
                CI_P1.Number1 = DR_Video("Year")
                CI_P1.Text2 = DR_Video("Rating") & ""
                CI_P1.Text4 = DR_Video("Category") & ""
                CI_P1.Number2 = VideoStatus.CHECK_IN
                CI_P1.Insert()

                If m_UDF_Created Then
                    D.Clear()
                    D.Client_Id = DR_Video("Video_Id")
                    D.Contact_Number = 0
                    D.AlphaNumericCol = DR_Video("Genre") & ""
                    D.Type_Id = m_UDF_TypeId
                    D.Insert()
                End If
            Next

            ' The marker is written only after both loops finish, so BPView_Initialized turns True
            ' only when the sample data was read through to the end.
            CI_P1.Clear()
            CI_P1.App_Id = "PELRAVEL_BPViewPlugins_Sys"
            CI_P1.Custom_Id = "PELRAVEL_BPViewPlugins_Sys"
            CI_P1.Custom_Number = 0
            CI_P1.Insert()

            m_Inited = True

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function UninstallBPViewData() As Boolean Implements IDataAccess.UninstallBPViewData
        'Remove data from phycial database table(CustomIndependat and CustomChild) linked through service 
        '    defined in data dictionary.
        Dim CI_P1 As CustomIndependent
        Dim CC_P2 As CustomChild
        Dim D As Detail
        Dim RC As Integer

        CI_P1 = m_MaHost.CreateObject("CustomIndependent", m_LoginStr)
        CC_P2 = m_MaHost.CreateObject("CustomChild", m_LoginStr)
        D = m_MaHost.CreateObject("Detail", m_LoginStr)

        CC_P2.Clear()
        CC_P2.App_Id = "PELRAVEL_BPViewPlugins"
        ' Each block selects all records of one kind and counts them before deleting. A count of
        ' zero skips the delete loop, and a failed count aborts with False.
        CC_P2.Select(0)
        If Not CC_P2.GetTotalRowCount(RC) Then
            Return False
        End If

        If RC > 0 Then
            Do
                If CC_P2.Delete = False Then
                    Return False
                End If
            Loop While CC_P2.GetNext
        End If

        ' Details are matched by Type_Id alone, so every value of the Genre field is removed, not
        ' just those written for videos.
        If m_UDF_Created Then
            D.Clear()
            D.Type_Id = m_UDF_TypeId
            D.Select(0)
            If Not D.GetTotalRowCount(RC) Then
                Return False
            End If

            If RC > 0 Then
                Do
                    If D.Delete = False Then
                        Return False
                    End If
                Loop While D.GetNext
            End If
        End If


        ' Removal runs in this order: rentals, Genre values, videos, prices and finally the
        ' marker. If any step fails, earlier kinds are already gone while m_Inited still reads
        ' True.
        CI_P1.Clear()
        CI_P1.App_Id = "PELRAVEL_BPViewPlugins_Video"
        CI_P1.Select(0)
        If Not CI_P1.GetTotalRowCount(RC) Then
            Return False
        End If

        If RC > 0 Then
            Do
                If CI_P1.Delete = False Then
                    Return False
                End If
            Loop While CI_P1.GetNext
        End If

        CI_P1.Clear()
        CI_P1.App_Id = "PELRAVEL_BPViewPlugins_Price"
        CI_P1.Select(0)
        If Not CI_P1.GetTotalRowCount(RC) Then
            Return False
        End If

        If RC > 0 Then
            Do
                If CI_P1.Delete = False Then
                    Return False
                End If
            Loop While CI_P1.GetNext
        End If

        CI_P1.Clear()
        CI_P1.App_Id = "PELRAVEL_BPViewPlugins_Sys"
        CI_P1.Custom_Id = "PELRAVEL_BPViewPlugins_Sys"
        CI_P1.Select(0)
        If Not CI_P1.GetTotalRowCount(RC) Then
            Return False
        End If

        If RC > 0 Then
            Do
                If CI_P1.Delete = False Then
                    Return False
                End If
            Loop While CI_P1.GetNext
        End If

        ' Cleared only after every kind has been removed, keeping BPView_Initialized in step with
        ' the marker.
        m_Inited = False

        Return True
    End Function

    Public Function LoadGenre() As System.Data.DataTable Implements IDataAccess.LoadGenre

        Return m_DaMgr.LoadGenre()

    End Function

    Public Function LoadRating() As System.Data.DataTable Implements IDataAccess.LoadRating

        Return m_DaMgr.LoadRating()

    End Function


    Public Function CreateUserDefinedField() As Boolean Implements IDataAccess.CreateUserDefinedField

        ' DataAccessMgr creates the field definition, and the definition is then looked up again
        ' with the same criteria as Open so that its Type_Id is cached.
        m_UDF_Created = m_DaMgr.CreateUserDefinedField()

        If m_UDF_Created Then
            Dim DD As DetailDefs

            DD = m_MaHost.CreateObject("DetailDefs", m_LoginStr)
            If DD Is Nothing Then
                m_UDF_Created = False
            Else
                DD.Clear()
                DD.Client_Type = 512
                DD.Code_Id = 0
                DD.Description = "Genre"

                If DD.Select(0) Then
                    m_UDF_TypeId = DD.Type_Id
                Else
                    ' When the new definition cannot be found, the flag is reset to False, so the
                    ' method reports failure even though DataAccessMgr reported success.
                    m_UDF_Created = False
                End If
                DD.EndSearch()
            End If
        End If

        Return m_UDF_Created

    End Function
End Class
