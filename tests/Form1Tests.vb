''' <summary>
''' Checks that a full print run of Form1's document, captured by a PreviewPrintController instead
''' of a printer, yields both pages with ink in the header band and a footer that changes with the
''' page number.
''' </summary>
Public Class Form1Tests
    <Fact>
    Public Sub PreviewGivesEveryPageWithTheFields()
        Using form As New Form1
            ' Two pages of the stand-in's layout on A4 or Letter.
            form.RichTextBox1.Text = New String("x"c, 6000)
            form.HeaderTextBox.Text = "Users"
            form.PageCheckBox.Checked = True
            Dim controller As New PreviewPrintController
            form.PrintDocument1.PrintController = controller
            form.PrintDocument1.Print()
            Dim pages = controller.GetPreviewPageInfo().Select(Function(p) New Bitmap(p.Image)).ToArray()
            Assert.Equal(2, pages.Length)
            Dim page = pages(0)
            Assert.NotEmpty(RichTextBoxCls2Tests.InkedColumns(page, New Rectangle(0, 0, page.Width, page.Height * 8 \ 100)))
            ' Encodes the bottom 8 percent of a page as 1 for each inked pixel and 0 for each
            ' white one, so two footers compare unequal whenever their drawn page numbers differ.
            Dim footer = Function(p As Bitmap) String.Concat(From y In Enumerable.Range(p.Height * 92 \ 100, p.Height * 8 \ 100)
                                                             From x In Enumerable.Range(0, p.Width)
                                                             Select If(p.GetPixel(x, y).R < 250, "1", "0"))
            Assert.Contains("1", footer(pages(0)))
            Assert.NotEqual(footer(pages(0)), footer(pages(1)))
        End Using
    End Sub
End Class
