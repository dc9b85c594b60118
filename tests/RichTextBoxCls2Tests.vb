''' <summary>
''' Draws pages of RichTextBoxCls2 into 850 by 1100 bitmaps with MarginArea as the margin bounds,
''' then probes pixels to assert where header, footer, borders and text land and what position Print
''' returns. InkedColumns scans a rectangle for inked columns, and Inked tests a small square around
''' one point.
''' </summary>
Public Class RichTextBoxCls2Tests
    ' Drawn one unit a pixel. The text area, 600 by 900 hundredths of an inch, is 8640 by 12960
    ' twips: 72 by 54 of the stand-in's cells. Topp is 90, Bottom 1010, Left 100 and Right 700.
    Private Shared ReadOnly MarginArea As New Rectangle(100, 100, 600, 900)

    Private Shared Function PrintPage(box As RichTextBoxCls2, Optional ByRef nextStart As Integer = 0) As Bitmap
        Dim page As New Bitmap(850, 1100)
        Using g = Graphics.FromImage(page)
            g.Clear(Color.White)
            nextStart = box.Print(New PrintPageEventArgs(g, MarginArea, New Rectangle(0, 0, 850, 1100), Nothing))
        End Using
        Return page
    End Function

    Friend Shared Function InkedColumns(page As Bitmap, area As Rectangle) As List(Of Integer)
        Dim columns As New List(Of Integer)
        For x = area.Left To area.Right - 1
            For y = area.Top To area.Bottom - 1
                ' The first pixel with red below 250 marks the column and Exit For leaves the y
                ' loop, so each x is listed once, in increasing order, and Min and Max give the
                ' ink's horizontal extent.
                If page.GetPixel(x, y).R < 250 Then columns.Add(x) : Exit For
            Next
        Next
        Return columns
    End Function

    Private Shared Function Inked(page As Bitmap, x As Integer, y As Integer) As Boolean
        ' Scans the 3 by 3 square centred on the point, e.g. x 399 to 401 and y 89 to 91 for (400,
        ' 90).
        Return InkedColumns(page, New Rectangle(x - 1, y - 1, 3, 3)).Count > 0
    End Function

    <Fact>
    Public Sub HeaderAboveTheTopLineAndTheDateOnlyWhenAsked()
        Using box As New RichTextBoxCls2 With {.Header = "Users", .TodayYesNo = False}
            Dim page = PrintPage(box)
            Assert.NotEmpty(InkedColumns(page, New Rectangle(100, 0, 300, 90)))
            Assert.Empty(InkedColumns(page, New Rectangle(550, 0, 150, 90)))
            Assert.Empty(InkedColumns(page, MarginArea))
            box.TodayYesNo = True
            Dim dated = InkedColumns(PrintPage(box), New Rectangle(550, 0, 150, 90))
            Assert.InRange(dated.Max(), 680, 697)
        End Using
    End Sub

    <Fact>
    Public Sub EachBorderWhereItIsDrawn()
        ' Top, bottom, left side, box's right side, rounded box's right side, top left corner.
        Dim points = {New Point(400, 90), New Point(400, 1010), New Point(80, 550), New Point(710, 550), New Point(730, 550), New Point(80, 90)}
        ' One digit per probe point in the order above; e.g. the box (type 1) inks top, bottom,
        ' left, its right side at 710 and the corner, giving 111101, while the rounded box inks
        ' 730 instead and leaves the corner empty.
        Dim expected = {"000000", "111101", "111010", "110000"}
        For borderType = 0 To 3
            Using box As New RichTextBoxCls2 With {.BorderType = borderType}
                Dim page = PrintPage(box)
                Dim found = String.Concat(points.Select(Function(p) If(Inked(page, p.X, p.Y), "1", "0")))
                Assert.Equal(expected(borderType), found)
                Assert.Empty(InkedColumns(page, MarginArea))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub FooterRightAlignedUnderTheBottomMarginWiderWithThePageNumber()
        Using box As New RichTextBoxCls2 With {.Footer = "Users", .PageNumber = 2, .PageYesNo = False}
            Dim plain = InkedColumns(PrintPage(box), New Rectangle(0, 1020, 850, 40))
            box.PageYesNo = True
            Dim numbered = InkedColumns(PrintPage(box), New Rectangle(0, 1020, 850, 40))
            Assert.InRange(plain.Max(), 680, 697)
            Assert.InRange(numbered.Max(), 680, 697)
            Assert.True(numbered.Min() < plain.Min() - 20)
        End Using
    End Sub

    <Fact>
    Public Sub ReturnsWhereTheNextPageStarts()
        Dim nextStart As Integer
        Using box As New RichTextBoxCls2 With {.FromCharPos = "0", .ToCharPos = "100"}
            PrintPage(box, nextStart)
            Assert.Equal(100, nextStart)
            box.ToCharPos = "10000"
            PrintPage(box, nextStart)
            ' When the limit exceeds what fits, one full page of 72 times 54 = 3888 positions is
            ' consumed, and starting from there the next page ends at 7776.
            Assert.Equal(72 * 54, nextStart)
            box.FromCharPos = nextStart.ToString()
            PrintPage(box, nextStart)
            Assert.Equal(2 * 72 * 54, nextStart)
        End Using
    End Sub
End Class
