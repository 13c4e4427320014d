Imports System.Data.Odbc
Imports Interop.MaxWinLib

''' <summary>
''' Joins the plug-in's classes the way the CRM does (IWinData.BeginSession with the stand-in host
''' objects, ICommand for commands and window events, IMenu for the menu) and answers the dialogs
''' the plug-in opens: message boxes with OK, other forms with the queued Answers, or Cancel when none is left.
''' </summary>
Friend Class Host
    Public Const ComPath As String = "DSN:MAS_VideoStore"
    Public Const OdbcPath As String = "/var/crm/Video Store"
    Public Const WindowOpen = 201, WindowClose = 202, RowChanged = 203
    Public Const CheckInOut = 11, ShowAll = 12, AddVideo = 13, EditVideo = 14, DeleteVideo = 15
    Public Const Setup = 16, InstallData = 17, UninstallData = 18, InstallUdf = 19

    Public ReadOnly App As Interop.MaxWinLib.Application
    Public ReadOnly Rec As CurrentRecord
    Public ReadOnly BP As BPWindow
    Public ReadOnly Menu As New IMenu
    Public ReadOnly Command As New ICommand
    ''' <summary>Texts of the message boxes, type names of the forms cancelled (and what Answers add), in order.</summary>
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Answers As New Queue(Of Action(Of Form))

    Sub New(ByVal DbPath As String)
        App = New Interop.MaxWinLib.Application(DbPath, "Video Store", "MASTER")
        Rec = New CurrentRecord(App)
        Dim WinData As New IWinData
        BP = New BPWindow(WinData)
        WinData.BeginSession(App, Rec, BP, New OMS, 0)
        BP.LoadColumns()
        Run(WindowOpen)
        BP.RefreshList("")
    End Sub

    ''' <summary>A host on an initialized store, the whole catalogue listed.</summary>
    Shared Function Initialized(ByVal DbPath As String) As Host
        Dim H As New Host(DbPath)
        H.Run(InstallData)
        If H.MenuState(ShowAll) = "1|0" Then H.Run(ShowAll)
        H.Seen.Clear()
        Return H
    End Function

    Function Run(ByVal Id As Integer) As Boolean
        Dim Result As Boolean
        Answering(Sub() Result = Command.OnCommand(Id))
        Return Result
    End Function

    Sub Answering(ByVal Act As Action)
        Dim T As New Timer With {.Interval = 150}
        AddHandler T.Tick, AddressOf Answer
        T.Start()
        Try
            Act()
        Finally
            T.Dispose()
        End Try
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim Top As Form = Nothing
        For Each F As Form In System.Windows.Forms.Application.OpenForms
            If F.Modal AndAlso F.Visible Then Top = F
        Next
        If Top Is Nothing Then Exit Sub
        ' Mono's message box keeps its text in msgbox_text.
        Dim Text = Top.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If Not Text Is Nothing Then
            Seen.Add(CStr(Text.GetValue(Top)))
            Top.DialogResult = DialogResult.OK
        ElseIf Answers.Count > 0 Then
            Dim Act = Answers.Dequeue()
            Top.BeginInvoke(Sub() Act(Top))
        Else
            Seen.Add(Top.GetType().Name)
            Top.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>Sets the named fields (text or list choice) and presses OK.</summary>
    Shared Function Fill(ByVal ParamArray NamesAndValues() As String) As Action(Of Form)
        Return Sub(F)
                   For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
                       Dim C As Control = F.Controls(NamesAndValues(i))
                       If TypeOf C Is ComboBox Then
                           DirectCast(C, ComboBox).SelectedIndex = DirectCast(C, ComboBox).FindStringExact(NamesAndValues(i + 1))
                       Else
                           C.Text = NamesAndValues(i + 1)
                       End If
                   Next
                   DirectCast(F.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    ''' <summary>Check-out dialog: picks the days, notes the price and due texts, presses OK.</summary>
    Function Rent(ByVal Days As Integer) As Action(Of Form)
        Return Sub(F)
                   DirectCast(F.Controls("Days"), ComboBox).SelectedItem = Days
                   Seen.Add(F.Controls("Price").Text)
                   Seen.Add(F.Controls("Due").Text)
                   DirectCast(F.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    Function MenuState(ByVal Id As Integer) As String
        Dim Items(Menu.GetMenuItemNumber() - 1) As String
        Menu.UpdateMenu(Items)
        For Each Item In Items
            If Item IsNot Nothing AndAlso Item.StartsWith(Id & "|") Then Return Item.Substring(Len(Id & "|"))
        Next
        Return Nothing
    End Function

    Sub SelectVideo(ByVal VideoId As String)
        BP.CurrentRow = BP.Rows.FindIndex(Function(R) CStr(R.Values(10)) = VideoId)
    End Sub

    Function Row(ByVal VideoId As String) As String()
        Dim i = BP.Rows.FindIndex(Function(R) CStr(R.Values(10)) = VideoId)
        If i < 0 Then Return Nothing
        Return Array.ConvertAll(BP.Rows(i).Values, Function(V) CStr(V))
    End Function

    Shared Function Sql(ByVal Query As String, ByVal ParamArray Values() As Object) As Object
        Using Con As New OdbcConnection("DSN=VideoStore")
            Con.Open()
            Dim Cmd As New OdbcCommand(Query, Con)
            For Each V In Values
                Cmd.Parameters.AddWithValue("?", V)
            Next
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Removes the store's rows, the genre values and C0002's notes; keeps the Genre field.</summary>
    Shared Sub ResetStore()
        Dim Udf As New Interop.MaxWinLib.Application(OdbcPath, "Video Store", "MASTER")
        Udf.AddNewUDF("Genre", "Alphanumeric", 512, 64, False, "MASTER", "Video Genre")
        Sql("DELETE FROM Custom_Child WHERE App_Id='PELRAVEL_BPViewPlugins'")
        Sql("DELETE FROM Custom_Independent WHERE App_Id LIKE 'PELRAVEL_BPViewPlugins_%'")
        Sql("DELETE FROM C_Genre")
        Sql("DELETE FROM Detail WHERE Type_Id IN (SELECT Type_Id FROM DetailDefs WHERE Description='Genre')")
        Sql("DELETE FROM Notes WHERE Client_Id='C0002'")
    End Sub

    Shared Function LastNote() As String
        Return CStr(Sql("SELECT Text FROM Notes WHERE Client_Id='C0002' AND Contact_Number=0 ORDER BY Note_Id DESC LIMIT 1"))
    End Function
End Class
