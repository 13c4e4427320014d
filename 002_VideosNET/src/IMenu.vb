' Supplies the host with the menu layout for the videos window and then with the current state of
' each command. CreateMenu fills a caller-supplied string array with pipe-delimited definitions,
' each command ending in an id from ModDef. UpdateMenu later fills another array with
' "id|flag|flag" records. Those records are computed from the shared data-access object, the
' display mode and the current video. Because UpdateMenu reads globals, its result changes as a
' session connects, tables are initialized or a video is selected.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic

Public Class IMenu
    ''' <summary>
    ''' Returns the constant 18, while CreateMenu itself fills indices 0 through 12.
    ''' </summary>
    Public Function GetMenuItemNumber() As Integer
        GetMenuItemNumber = 18
    End Function
    
    Public Function CreateMenu(ByRef CreateMenuArrayObj As Object) As Boolean
        Dim CreateMenuArray() As String

        ' The Object is converted to a String array without copying, so the writes below land in
        ' the caller's array; it must hold at least 13 elements.
        CreateMenuArray = CreateMenuArrayObj

		' Each definition reads "digit|caption|help text|command id|flag|flag", and the ampersand
		' in a caption marks its access key; entries whose caption is "ss" carry no id or flags.
		CreateMenuArray(0) = "1|&Check In / Out|Check the video in or out." & "|" & ModDef.MENU_CHECK_IN_OUT & "|1|0"
		CreateMenuArray(1) = "1|ss"
		' Show All is the only definition whose last field is 1, which matches the second flag
		' UpdateMenu gives it in full display mode.
		CreateMenuArray(2) = "1|&Show All|Show all videos or only those assigned to the current customer." & "|" & ModDef.MENU_SHOW_ALL & "|1|1"
		CreateMenuArray(3) = "1|ss"
		CreateMenuArray(4) = "1|&Add|Add a new video to the database." & "|" & ModDef.MENU_ADD_VIDEO & "|1|0"
		CreateMenuArray(5) = "1|&Edit|Edit the selected video listing." & "|" & ModDef.MENU_EDIT_VIDEO & "|1|0"
		CreateMenuArray(6) = "1|&Delete|Delete the selected video from the database." & "|" & ModDef.MENU_DELETE_VIDEO & "|1|0"

        CreateMenuArray(7) = "1|ss"

        ' Setup starts with 0 and the three entries after it start with 2, unlike the 1 used by
        ' the video commands above.
        CreateMenuArray(8) = "0|Set&up|Setup user-defined-fields and data for 3rd party tables." & "|" & ModDef.MENU_SETUP & "|1|0"
        CreateMenuArray(9) = "2|Initialize|Install initial data to 3rd party tables." & "|" & ModDef.MENU_INSTALL_DATA & "|1|0"
        CreateMenuArray(10) = "2|Uninitialize|Uninstall initial data from 3rd party tables." & "|" & ModDef.MENU_UNINSTALL_DATA & "|1|0"
        CreateMenuArray(11) = "2|ss"
        CreateMenuArray(12) = "2|Create UDF|Create User-Defined-Field." & "|" & ModDef.MENU_INSTALL_UDF & "|1|0"

        ' Always returns True; nothing is validated.
        CreateMenu = True
    End Function
    
    Public Function UpdateMenu(ByRef UpdateMenuArrayObj As Object) As Boolean
        Dim UpdateMenuArray() As String
        Dim deCurrentDAT() As DataAccessMgr.DataAccessType
        Dim nDATCount As Integer
        Dim bAddMaxNET, bAddMaxAccess, bAddODBC As Boolean
        
        UpdateMenuArray = UpdateMenuArrayObj

        ' Before a data-access object exists, indices 0 to 8 mark every command "|0|0" and the
        ' function returns early.
        If g_DataAccess Is Nothing Then
			UpdateMenuArray(0) = ModDef.MENU_CHECK_IN_OUT & "|0|0"
			UpdateMenuArray(1) = ModDef.MENU_SHOW_ALL & "|0|0"
			UpdateMenuArray(2) = ModDef.MENU_ADD_VIDEO & "|0|0"
			UpdateMenuArray(3) = ModDef.MENU_EDIT_VIDEO & "|0|0"
			UpdateMenuArray(4) = ModDef.MENU_DELETE_VIDEO & "|0|0"

			UpdateMenuArray(5) = ModDef.MENU_SETUP & "|0|0"
			UpdateMenuArray(6) = ModDef.MENU_INSTALL_DATA & "|0|0"
			UpdateMenuArray(7) = ModDef.MENU_UNINSTALL_DATA & "|0|0"
			UpdateMenuArray(8) = ModDef.MENU_INSTALL_UDF & "|0|0"

            UpdateMenu = True

			Exit Function
		End If


        ' Create UDF gets the first flag 1 only while neither the UDFs exist nor the view is
        ' initialized; for example both False gives "id|1|0".
        If g_DataAccess.UDF_Created = True Or g_DataAccess.BPView_Initialized = True Then
            UpdateMenuArray(0) = ModDef.MENU_INSTALL_UDF & "|0|" & "0"
        Else
            UpdateMenuArray(0) = ModDef.MENU_INSTALL_UDF & "|1|" & "0"
        End If

        ' Initialize and Uninitialize are opposites: exactly one of them gets the first flag 1,
        ' depending on BPView_Initialized.
        If g_DataAccess.BPView_Initialized = True Then
            UpdateMenuArray(1) = ModDef.MENU_INSTALL_DATA & "|0|" & "0"
            UpdateMenuArray(2) = ModDef.MENU_UNINSTALL_DATA & "|1|" & "0"
        Else
            UpdateMenuArray(1) = ModDef.MENU_INSTALL_DATA & "|1|" & "0"
            UpdateMenuArray(2) = ModDef.MENU_UNINSTALL_DATA & "|0|" & "0"
        End If
        ' In this branch the layout differs from the early-exit one, with setup commands at 0 to 3
        ' and video commands at 6 to 10.
        UpdateMenuArray(3) = ModDef.MENU_SETUP & "|1|0"

        deCurrentDAT = g_DataMgr.SupportedDataAccessMethod

        bAddODBC = False
        bAddMaxAccess = False
        bAddMaxNET = False
        For nDATCount = 0 To UBound(deCurrentDAT)
            Select Case deCurrentDAT(nDATCount)
                Case DataAccessMgr.DataAccessType.ODBC_DataAccess 'ODBC
                    bAddODBC = True
                Case DataAccessMgr.DataAccessType.MaAccess_DataAccess 'MO
                    bAddMaxAccess = True
                Case DataAccessMgr.DataAccessType.ValrariaNET_DataAccess 'NET
                    bAddMaxNET = True
            End Select
        Next nDATCount

        ' Without an initialized view every video command gets the first flag 0.
        If g_DataAccess.BPView_Initialized = False Then
            UpdateMenuArray(6) = ModDef.MENU_CHECK_IN_OUT & "|0|0"
            UpdateMenuArray(7) = ModDef.MENU_SHOW_ALL & "|0|0"
            UpdateMenuArray(8) = ModDef.MENU_ADD_VIDEO & "|0|0"
            UpdateMenuArray(9) = ModDef.MENU_EDIT_VIDEO & "|0|0"
            UpdateMenuArray(10) = ModDef.MENU_DELETE_VIDEO & "|0|0"
        ElseIf g_DisplayMode = ModDef.DisplayMode.DIS_FULL Then
            If GetCurrentVideoId() Is Nothing Then
                UpdateMenuArray(6) = ModDef.MENU_CHECK_IN_OUT & "|0|0"
            Else
                UpdateMenuArray(6) = ModDef.MENU_CHECK_IN_OUT & "|1|0"
            End If
            UpdateMenuArray(7) = ModDef.MENU_SHOW_ALL & "|1|1"
            UpdateMenuArray(8) = ModDef.MENU_ADD_VIDEO & "|1|0"
            If GetCurrentVideoId() Is Nothing Then
                UpdateMenuArray(9) = ModDef.MENU_EDIT_VIDEO & "|0|0"
                UpdateMenuArray(10) = ModDef.MENU_DELETE_VIDEO & "|0|0"
            Else
                UpdateMenuArray(9) = ModDef.MENU_EDIT_VIDEO & "|1|0"
                UpdateMenuArray(10) = ModDef.MENU_DELETE_VIDEO & "|1|0"
            End If
        Else
            ' In the other mode only Check In / Out can be on, and only for a selected video whose
            ' status is CHECK_OUT; AndAlso keeps GetCurrentVideoStatus from running when nothing
            ' is selected.
            If Not GetCurrentVideoId() Is Nothing AndAlso GetCurrentVideoStatus() = ModDef.VideoStatus.CHECK_OUT Then
                UpdateMenuArray(6) = ModDef.MENU_CHECK_IN_OUT & "|1|0"
            Else
                UpdateMenuArray(6) = ModDef.MENU_CHECK_IN_OUT & "|0|0"
            End If
            UpdateMenuArray(7) = ModDef.MENU_SHOW_ALL & "|1|0"
            UpdateMenuArray(8) = ModDef.MENU_ADD_VIDEO & "|0|0"
            UpdateMenuArray(9) = ModDef.MENU_EDIT_VIDEO & "|0|0"
            UpdateMenuArray(10) = ModDef.MENU_DELETE_VIDEO & "|0|0"
        End If

        UpdateMenu = True
    End Function
    
    End Class
