''' <summary>
''' The command class the CRM calls with each menu command (ModDef.MENU_*) and window event
''' (ModDef.BP_WINDOW_*) of the plug-in window. BeginSession of IWinData runs first.
''' </summary>
Public Class ICommand
    ''' <summary>
    ''' Returns False for an id the plug-in does not handle or when the data source does not open.
    ''' </summary>
    Public Function OnCommand(ByVal lCommandID As Integer) As Boolean
        Select Case lCommandID
            Case ModDef.BP_WINDOW_OPEN
                ' SupportedDataAccessMethod offers exactly one method for the current database.
                g_DataAccess = g_DataMgr.CreateDataAccessObject(g_DataMgr.SupportedDataAccessMethod()(0))
                If Not g_DataAccess.Open(ModDef.USERID, ModDef.PASSWORD) Then
                    g_DataAccess = Nothing
                    MessageBox.Show(ModDef.STR_MSG_OPEN_DATASOURCE_FAIL & vbCrLf & DataAccessMgr.LastError, _
                        DLL_NAME, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Return False
                End If
            Case ModDef.BP_WINDOW_CLOSE
                If Not g_DataAccess Is Nothing Then g_DataAccess.Close()
                g_DataAccess = Nothing
            Case ModDef.BP_WINDOW_ROW_CHANGED
                ' The current record changed: the customer's history follows it.
                If g_DisplayMode = ModDef.DisplayMode.DIS_FOLLOWING Then g_MaxBP.RefreshList(DLL_NAME)
            Case ModDef.MENU_CHECK_IN_OUT
                Exec_CheckInOut()
            Case ModDef.MENU_ADD_VIDEO
                Exec_AddVideo()
            Case ModDef.MENU_EDIT_VIDEO
                Exec_EditVideo()
            Case ModDef.MENU_DELETE_VIDEO
                Exec_DeleteVideo()
            Case ModDef.MENU_SHOW_ALL
                If g_DisplayMode = ModDef.DisplayMode.DIS_FULL Then
                    g_DisplayMode = ModDef.DisplayMode.DIS_FOLLOWING
                Else
                    g_DisplayMode = ModDef.DisplayMode.DIS_FULL
                End If
                g_MaxBP.RefreshList(DLL_NAME)
            Case ModDef.MENU_INSTALL_DATA
                ShowResult(g_DataAccess.InstallBPViewData( _
                    IO.Path.Combine(IO.Path.GetDirectoryName(AssemblyPath), "VideoData.xml")), _
                    ModDef.STR_MSG_INSTALL_OK, ModDef.STR_MSG_INSTALL_FAIL)
            Case ModDef.MENU_UNINSTALL_DATA
                ShowResult(g_DataAccess.UninstallBPViewData(), ModDef.STR_MSG_UNINSTALL_OK, ModDef.STR_MSG_UNINSTALL_FAIL)
            Case ModDef.MENU_INSTALL_UDF
                ShowResult(g_DataAccess.CreateUserDefinedField(), ModDef.STR_MSG_CREATEUDF_OK, ModDef.STR_MSG_CREATEUDF_FAIL)
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Sub ShowResult(ByVal bSuccess As Boolean, ByVal OkText As String, ByVal FailText As String)
        If bSuccess Then
            MessageBox.Show(OkText, DLL_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(FailText, DLL_NAME, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End If
        g_MaxBP.RefreshList(DLL_NAME)
    End Sub
End Class
