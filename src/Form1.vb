''' <summary>
''' Builds a window where a rich text editor fills the space under a strip of header, footer, date,
''' page-number and border controls, and prints the editor's text through one PrintDocument that
''' both buttons share. BeginPrint resets the shared character position and page counter. Each
''' PrintPage then copies the current field values onto the editor and lets the editor's Print draw
''' one page from that position. The position Print returns is kept for the next page.
''' </summary>
Public Class Form1
    Inherits Form

    Friend RichTextBox1 As New RichTextBoxCls2 With {.Dock = DockStyle.Fill}
    Friend HeaderTextBox As New TextBox
    Friend FooterTextBox As New TextBox
    Friend TodayCheckBox As New CheckBox With {.Text = "Today's date", .AutoSize = True}
    Friend PageCheckBox As New CheckBox With {.Text = "Page number", .AutoSize = True}
    Friend BorderComboBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents PreviewButton As New Button With {.Text = "Print Preview", .AutoSize = True}
    Friend WithEvents PrintButton As New Button With {.Text = "Print", .AutoSize = True}
    Friend WithEvents PrintDocument1 As New PrintDocument

    Private NextCharPos As Integer
    Private PageNumber As Integer

    Public Sub New()
        Text = "SystemUsers"
        ClientSize = New Size(800, 600)
        BorderComboBox.Items.AddRange({"None", "Box", "Rounded box", "Top and bottom lines"})
        BorderComboBox.SelectedIndex = 0
        Dim fields As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        fields.Controls.AddRange({New Label With {.Text = "Header", .AutoSize = True}, HeaderTextBox,
                                  New Label With {.Text = "Footer", .AutoSize = True}, FooterTextBox, TodayCheckBox, PageCheckBox,
                                  New Label With {.Text = "Border", .AutoSize = True}, BorderComboBox, PreviewButton, PrintButton})
        Controls.Add(RichTextBox1)
        ' Added after the fill-docked editor so the top-docked strip is laid out first and the
        ' editor fills only what remains.
        Controls.Add(fields)
    End Sub

    Private Sub PreviewButton_Click(sender As Object, e As EventArgs) Handles PreviewButton.Click
        Using dialog As New PrintPreviewDialog With {.Document = PrintDocument1}
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ' Mono's PrintPreviewDialog leaves its own print button undone, so the form sends the document too.
    Private Sub PrintButton_Click(sender As Object, e As EventArgs) Handles PrintButton.Click
        PrintDocument1.Print()
    End Sub

    Private Sub PrintDocument1_BeginPrint(sender As Object, e As PrintEventArgs) Handles PrintDocument1.BeginPrint
        ' Runs at the start of every preview or print job, so a second job starts again from the
        ' first character and page 1.
        NextCharPos = 0
        PageNumber = 1
    End Sub

    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintDocument1.PrintPage
        With RichTextBox1
            .FromCharPos = NextCharPos
            .ToCharPos = .TextLength
            .Header = HeaderTextBox.Text
            .Footer = FooterTextBox.Text
            .TodayYesNo = TodayCheckBox.Checked
            .PageYesNo = PageCheckBox.Checked
            .PageNumber = PageNumber
            .BorderType = BorderComboBox.SelectedIndex
            NextCharPos = .Print(e)
            ' Ends the job once the returned position reaches the text length; e.g. with 6000
            ' characters and 3888 printed on page 1, 3888 is below 6000 so page 2 follows, returns
            ' 6000 and stops.
            e.HasMorePages = NextCharPos < .TextLength
        End With
        PageNumber += 1
    End Sub
End Class
