''' <summary>
''' Check-out of one video to the current customer: the number of days (1 to 5), the due day and
''' the price. DaysRented holds the choice after OK.
''' </summary>
Public Class frmRent
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' This row is only read, for the title shown and for the category that sets the price.
    ''' </summary>
    Private m_VideoRow As DataRow
    Private WithEvents cboDays As ComboBox
    Private lblDue, lblPrice As Label

    Public Sub New(ByVal VideoRow As DataRow)
        m_VideoRow = VideoRow
        Text = ModDef.TITLE_FRM_CHECK_OUT
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(380, 230)

        AddLabel("Video", VideoRow("Title") & " (" & VideoRow("Category") & ")", 0)
        AddLabel("Customer", CurrentClientName(), 1)
        Controls.Add(New Label With {.Text = "Days", .Location = New Point(12, 15 + 2 * 30), .AutoSize = True})
        ' The list holds the Integers 1 to 5, so DaysRented can convert the selected item back
        ' with CInt.
        cboDays = New ComboBox With {.Name = "Days", .DropDownStyle = ComboBoxStyle.DropDownList, _
            .Location = New Point(100, 12 + 2 * 30), .Width = 60}
        For iDay As Integer = 1 To 5
            cboDays.Items.Add(iDay)
        Next
        Controls.Add(cboDays)
        lblDue = AddLabel("Due", "", 3)
        lblPrice = AddLabel("Price", "", 4)
        Controls.Add(New Label With {.Text = ModDef.STR_DUE_TIME_MSG, .Location = New Point(12, 15 + 5 * 30), .AutoSize = True})

        Dim btnOK As New Button With {.Text = "OK", .Location = New Point(200, 190), .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(290, 190), .DialogResult = DialogResult.Cancel}
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        AcceptButton = btnOK
        CancelButton = btnCancel
        ' This comes last on purpose. Setting the index raises SelectedIndexChanged, which fills
        ' the due and price labels for 1 day before the form shows, and lblDue and lblPrice must
        ' already exist by then.
        cboDays.SelectedIndex = 0
    End Sub

    Public ReadOnly Property DaysRented() As Integer
        Get
            Return CInt(cboDays.SelectedItem)
        End Get
    End Property

    Private Function AddLabel(ByVal Caption As String, ByVal Value As String, ByVal Line As Integer) As Label
        Controls.Add(New Label With {.Text = Caption, .Location = New Point(12, 15 + Line * 30), .AutoSize = True})
        ' The value label is named after its caption ("Due", "Price"), which is the name the tests
        ' read through Controls.
        Dim lbl As New Label With {.Name = Caption, .Text = Value, .Location = New Point(100, 15 + Line * 30), .AutoSize = True}
        Controls.Add(lbl)
        Return lbl
    End Function

    Private Sub cboDays_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboDays.SelectedIndexChanged
        ' Weekday gives 1 (Sunday) to 7, so the due day is Weekday + days (DayOfTheWeek takes up to 13).
        lblDue.Text = ModDef.STR_PRE_DUE & DayOfTheWeek(Weekday(Now) + DaysRented) & " " & _
            Now.AddDays(DaysRented).ToShortDateString() & ", " & ModDef.STR_DUE_TIME
        ' The price is formatted with the current culture: Classic for 1 day gives "$1.99", or
        ' "$1,99" under de-DE. An unknown category returns -1 and shows "$-1.00".
        lblPrice.Text = "$" & RentalCost(m_VideoRow("Category"), DaysRented).ToString("0.00")
    End Sub
End Class
