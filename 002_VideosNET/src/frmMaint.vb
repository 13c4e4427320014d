''' <summary>
''' Adds ("INSERT") or edits ("EDIT") one video listing. OK checks the fields, writes them into
''' VideoRow and closes with DialogResult.OK; the caller saves the row.
''' </summary>
Public Class frmMaint
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The same DataRow the caller passed in and later reads back through VideoRow. Fields are
    ''' written into it only in btnOK_Click, after CheckFields passes, so a cancelled dialog leaves
    ''' it as it was.
    ''' </summary>
    Private m_VideoRow As DataRow
    ''' <summary>
    ''' Only the exact string "INSERT" selects add behaviour. Any other value is handled as an edit:
    ''' the Tag ID is read-only, there is no uniqueness check, and VideoId and CheckFlag are not
    ''' written.
    ''' </summary>
    Private m_Mode As String
    Private txtVideoId, txtTitle, txtDirector, txtYear As TextBox
    Private cboRating, cboGenre, cboCategory As ComboBox
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    Public Sub New(ByVal VideoRow As DataRow, ByVal Mode As String)
        m_VideoRow = VideoRow
        m_Mode = Mode
        Text = IIf(Mode = "INSERT", ModDef.TITLE_FRM_ADD, ModDef.TITLE_FRM_EDIT)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(380, 290)

        ' AddField names each control after its caption with spaces removed, so "Tag ID" becomes
        ' the control name "TagID". Rows are 32 pixels apart.
        txtVideoId = AddField(New TextBox, "Tag ID", 0)
        txtTitle = AddField(New TextBox, "Title", 1)
        txtDirector = AddField(New TextBox, "Director", 2)
        txtYear = AddField(New TextBox, "Year", 3)
        cboRating = AddCombo("Rating", 4, g_DataAccess.LoadRating())
        cboGenre = AddCombo("Genre", 5, g_DataAccess.LoadGenre())
        ' The Category choices come from the first column of the pricing table, not from a list of
        ' categories.
        cboCategory = AddCombo("Category", 6, g_DataAccess.LoadPricing())

        ' btnOK has no DialogResult, so clicking it does not close the form by itself. btnOK_Click
        ' closes the form only when the fields pass their checks. Cancel closes directly.
        btnOK = New Button With {.Text = "OK", .Location = New Point(200, 250)}
        btnCancel = New Button With {.Text = "Cancel", .Location = New Point(290, 250), .DialogResult = DialogResult.Cancel}
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        AcceptButton = btnOK
        CancelButton = btnCancel

        If Mode = "INSERT" Then
            ' In insert mode only the category gets a preselection. SelectItem falls back to the
            ' first item when the default is not in the list.
            SelectItem(cboCategory, ModDef.STR_DEFAULT_CATEGORY)
        Else
            ' The Tag ID is the key of the listing and stays fixed on edit.
            txtVideoId.Text = VideoRow("VideoId") & ""
            txtVideoId.ReadOnly = True
            txtTitle.Text = VideoRow("Title") & ""
            txtDirector.Text = VideoRow("Director") & ""
            ' A year of 0 is what btnOK_Click stores for "no year", so both 0 and DBNull leave the
            ' box empty.
            If Not IsDBNull(VideoRow("Year")) AndAlso VideoRow("Year") <> 0 Then txtYear.Text = VideoRow("Year")
            SelectItem(cboRating, VideoRow("Rating") & "")
            SelectItem(cboGenre, VideoRow("Genre") & "")
            SelectItem(cboCategory, VideoRow("Category") & "")
        End If
    End Sub

    Public ReadOnly Property VideoRow() As DataRow
        Get
            Return m_VideoRow
        End Get
    End Property

    Private Function AddField(Of T As Control)(ByVal Field As T, ByVal Caption As String, ByVal Line As Integer) As T
        Controls.Add(New Label With {.Text = Caption, .Location = New Point(12, 15 + Line * 32), .AutoSize = True})
        Field.Name = Caption.Replace(" ", "")
        Field.Location = New Point(100, 12 + Line * 32)
        Field.Width = 265
        Controls.Add(Field)
        Return Field
    End Function

    ' The first column of each row is one choice. Nothing (no prices) leaves the list empty.
    Private Function AddCombo(ByVal Caption As String, ByVal Line As Integer, ByVal Choices As DataTable) As ComboBox
        Dim cbo As ComboBox = AddField(New ComboBox, Caption, Line)
        ' With DropDownList the text can only be a listed item, or empty when nothing is selected.
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
        If Not Choices Is Nothing Then
            For Each Row As DataRow In Choices.Rows
                cbo.Items.Add(CStr(Row(0)))
            Next
        End If
        Return cbo
    End Function

    Private Sub SelectItem(ByVal cbo As ComboBox, ByVal Value As String)
        ' Lookup order: an exact match first; then, for a blank value, an item made of a single
        ' space; then the first item. If the list is empty, i stays -1 and the selection is
        ' cleared.
        Dim i As Integer = cbo.FindStringExact(Value)
        If i < 0 AndAlso Value.Trim = "" Then i = cbo.FindStringExact(" ")
        If i < 0 AndAlso cbo.Items.Count > 0 Then i = 0
        cbo.SelectedIndex = i
    End Sub

    ''' <summary>
    ''' Returns False so that a check can fail and report in one statement (Return ShowError). Focus
    ''' moves to the field at fault.
    ''' </summary>
    Private Function ShowError(ByVal Message As String, ByVal Field As Control) As Boolean
        MessageBox.Show(Message, IIf(m_Mode = "INSERT", ModDef.TITLE_DLG_ADD_ERROR, ModDef.TITLE_FRM_EDIT), _
            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Field.Focus()
        Return False
    End Function

    ''' <summary>
    ''' The checks run in order (Tag ID on insert, then Title, then Year), and the first failure
    ''' stops them. Only one message is shown per OK press.
    ''' </summary>
    Private Function CheckFields() As Boolean
        Dim VideoId As String = txtVideoId.Text.Trim
        If m_Mode = "INSERT" Then
            ' GetVideo gives Nothing, or a row without a VideoId, for an unknown Tag ID.
            Dim Existing As DataRow = Nothing
            If VideoId <> "" Then Existing = g_DataAccess.GetVideo(VideoId)
            If VideoId = "" OrElse (Not Existing Is Nothing AndAlso Not IsDBNull(Existing("VideoId"))) Then
                Return ShowError(ModDef.ERROR_NEED_UNIQUE_ID, txtVideoId)
            End If
        End If
        If txtTitle.Text.Trim = "" Then Return ShowError(ModDef.ERROR_NEED_TITLE, txtTitle)
        ' Year is optional. It must be numeric and at most 32767 in size so that CShort in
        ' btnOK_Click cannot overflow: "99999" is rejected, "2001" passes.
        If txtYear.Text.Trim <> "" AndAlso (Not IsNumeric(txtYear.Text) OrElse Math.Abs(Val(txtYear.Text)) > Short.MaxValue) Then
            Return ShowError(ModDef.ERROR_NEED_NUMBER_VALUE, txtYear)
        End If
        Return True
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If Not CheckFields() Then Exit Sub
        If m_Mode = "INSERT" Then
            ' Only a new video gets its key and a checked-in status. An edit keeps both.
            m_VideoRow("VideoId") = txtVideoId.Text.Trim
            m_VideoRow("CheckFlag") = ModDef.VideoStatus.CHECK_IN
        End If
        m_VideoRow("Title") = txtTitle.Text.Trim
        m_VideoRow("Director") = txtDirector.Text.Trim
        ' An empty year is stored as 0.
        m_VideoRow("Year") = IIf(txtYear.Text.Trim = "", 0, CShort(Val(txtYear.Text)))
        m_VideoRow("Rating") = cboRating.Text.Trim
        m_VideoRow("Genre") = cboGenre.Text.Trim
        m_VideoRow("Category") = cboCategory.Text
        ' Setting DialogResult closes the modal dialog with OK.
        DialogResult = DialogResult.OK
    End Sub
End Class
