' Feeds rows of video data to a host grid window through a reset-then-iterate protocol.
' BeginSession stores the host objects in shared globals and creates the data manager, and
' GetColNumber and GetColInfo describe eleven columns. ResetRow loads a DataSet into m_ds and
' rewinds m_RowNo, and GetNextRow then returns one row per call until it returns False. The
' display mode decides whether rows come from the full video table or from the current customer's
' rental history.
Option Strict Off
Option Explicit On

Imports Interop.MaxWinLib
Imports System.Data
Imports VideosNET.ModDef

Public Class IWinData
    ''' <summary>
    ''' Set by ResetRow and read by GetNextRow, so GetNextRow relies on a successful ResetRow having
    ''' run first.
    ''' </summary>
    Private m_ds As DataSet
    ''' <summary>
    ''' Index of the last row handed out; -1 means none yet.
    ''' </summary>
    Private m_RowNo As Integer

    <CLSCompliant(False)>
    Public Function BeginSession(ByVal MaxApp As Interop.MaxWinLib.Application, ByVal MaxRec As Interop.MaxWinLib.CurrentRecord, ByVal MaxBP As BPWindow, ByVal MaxOMS As OMS, ByVal MainMaxHwnd As Integer) As Object
        g_MaxApp = MaxApp
        g_MaxRec = MaxRec
        g_MaxBP = MaxBP

        g_DataMgr = New DataAccessMgr(g_MaxApp, g_MaxRec)
		
		DLL_NAME = GetAssemblyName()
    End Function
    
    Public Function GetWindowTitle(ByVal iSize As Short) As String
        GetWindowTitle = ModDef.WIN_TITLE
    End Function
    
    Public Function GetColNumber() As Integer
        GetColNumber = 11
    End Function
    
    ''' <summary>
    ''' Fills the caller's arrays in place, as IMenu.CreateMenu does; both need at least 11
    ''' elements, matching GetColNumber, and widths follow the same order as names.
    ''' </summary>
    Public Function GetColInfo(ByRef ppColObj As Object, ByRef ppSizeObj As Object) As Object
        Dim ppColArray() As String
        Dim ppSizeArray() As Integer

        GetColInfo = True
        ppColArray = ppColObj
        ppColArray(0) = "Title"
        ppColArray(1) = "Director"
        ppColArray(2) = "Year"
        ppColArray(3) = "Rating"
        ppColArray(4) = "Genre"
        ppColArray(5) = "Category"
        ppColArray(6) = "Status"
        ppColArray(7) = "Rental"
        ppColArray(8) = "Due"
        ppColArray(9) = "Return"
        ppColArray(10) = "VideoId"

        ppSizeArray = ppSizeObj
        ppSizeArray(0) = 25
        ppSizeArray(1) = 15
        ppSizeArray(2) = 6
        ppSizeArray(3) = 8
        ppSizeArray(4) = 12
        ppSizeArray(5) = 12
        ppSizeArray(6) = 8
        ppSizeArray(7) = 12
        ppSizeArray(8) = 12
        ppSizeArray(9) = 12
        ' VideoId gets width 0 while GetNextRow still fills it in every row.
        ppSizeArray(10) = 0
    End Function

    Public Function ResetRow() As Boolean
        Dim strId As String
        Dim nContact As Short

        ' Returns False with m_ds left as it was when there is no data access or the view is not
        ' initialized.
        If g_DataAccess Is Nothing OrElse g_DataAccess.BPView_Initialized = False Then
            Return False
        End If

        ' Full mode passes an empty id and contact 0 to LoadVideos; otherwise the current record's
        ' identification and contact number select one customer's data.
        If g_DisplayMode = ModDef.DisplayMode.DIS_FULL Then
            'load videos
            m_ds = g_DataAccess.LoadVideos("", 0)
        Else
            'load videos for selected customer
            strId = g_MaxRec.GetFieldValue("IDentification")
            nContact = g_MaxRec.GetFieldValue("Contact_Number")
            m_ds = g_DataAccess.LoadVideos(strId, nContact)
        End If


        'reset row
        m_RowNo = -1
        Return True
    End Function


    ''' <summary>
    ''' vVidKey is "row-VideoId", so a video appearing twice in rental history still gets distinct
    ''' keys; for example row 3 of video 42 gives "3-42".
    ''' </summary>
    Public Function GetNextRow(ByRef vVidKey As Object, ByRef ppRowObj As Object) As Boolean

        If g_DataAccess.BPView_Initialized = False Then
            Return False
        End If

        Dim ppRowArray() As Object
        ppRowArray = ppRowObj
        ' Pre-increment means the first call after ResetRow reads row 0; once m_RowNo equals the
        ' row count, the end is reached and False is returned.
        m_RowNo = m_RowNo + 1

        If g_DisplayMode = ModDef.DisplayMode.DIS_FULL Then
            Dim drVideo As DataRow
            Dim dtVideo As DataTable

            dtVideo = m_ds.Tables("Videos")
            If dtVideo.Rows.Count = m_RowNo Then
                Return False
            End If
            drVideo = dtVideo.Rows(m_RowNo)

            vVidKey = m_RowNo & "-" & drVideo("VideoId")

            'put in values
            ppRowArray(0) = drVideo("Title") & ""
            ppRowArray(1) = drVideo("Director") & ""
            ' A year of 0 is shown as blank.
            ppRowArray(2) = IIf(drVideo("Year") = 0, "", drVideo("Year"))
            ppRowArray(3) = drVideo("Rating") & ""
            ppRowArray(4) = drVideo("Genre") & ""
            ppRowArray(5) = drVideo("Category") & ""
            ppRowArray(6) = GetVideoStatusName(drVideo("CheckFlag"))

			'set values
			ppRowArray(7) = "N/A"
			' Full mode has no rental record, so the three rental columns show N/A.
			ppRowArray(8) = "N/A"
			ppRowArray(9) = "N/A"
            ppRowArray(10) = drVideo("VideoId")
        Else
            Dim drRental As DataRow
            Dim drVideo As DataRow

            Dim dtRental As DataTable
            Dim dtVideo As DataTable
            dtRental = m_ds.Tables("RentalHistory")
            dtVideo = m_ds.Tables("Videos")

            If dtRental.Rows.Count = m_RowNo Then
                Return False
            End If
            drRental = dtRental.Rows(m_RowNo)
            ' Rows.Find needs a primary key on the Videos table and returns Nothing when no video
            ' matches the rental's VideoId.
            drVideo = dtVideo.Rows.Find(drRental("VideoId"))

            vVidKey = m_RowNo & "-" & drVideo("VideoId")

            'put in values
            ppRowArray(0) = drVideo("Title") & ""
            ppRowArray(1) = drVideo("Director") & ""
            ppRowArray(2) = IIf(drVideo("Year") = 0, "", drVideo("Year"))
            ppRowArray(3) = drVideo("Rating") & ""
            ppRowArray(4) = drVideo("Genre") & ""
            ppRowArray(5) = drVideo("Category") & ""
            ppRowArray(6) = GetVideoStatusName(drVideo("CheckFlag"))

            'set values
            ppRowArray(7) = g_DataMgr.GetODBCDateString(drRental("RentalDate"))
            ppRowArray(8) = g_DataMgr.GetODBCDateString(drRental("DueDate"))
            ' A DBNull return date and the 1900-01-01 value both show as blank; OrElse keeps a
            ' DBNull from being passed to GetODBCDateString.
            If IsDBNull(drRental("ReturnDate")) OrElse g_DataMgr.GetODBCDateString(drRental("ReturnDate")) = "1900-01-01" Then
                ppRowArray(9) = ""
            Else
                ppRowArray(9) = g_DataMgr.GetODBCDateString(drRental("ReturnDate"))
            End If
            ppRowArray(10) = drVideo("VideoId")
        End If

        Return True
    End Function

		
    ''' <summary>
    ''' Only property 0 is answered, with the bottom-right window position; any other id leaves
    ''' lPropertyValue as passed in.
    ''' </summary>
    Public Function GetProperties(ByVal lPropertyID As Integer, ByRef lPropertyValue As Integer) As Object
        Select Case lPropertyID
			Case 0
			lPropertyValue = ModDef.BP_WINDOW_POSITION_BOTTOM_RIGHT
        End Select

    End Function
End Class
