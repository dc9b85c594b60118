''' <summary>
''' Extends a RichTextBox so that a range of its formatted content can be printed one page at a
''' time, with a header, an optional date, a border and a footer drawn around it. The caller sets
''' the write-only properties, which only store values into the private fields, and then calls Print
''' from a PrintPage handler. Print has the control render the character range into the page's
''' device context through EM_FORMATRANGE. After releasing that context, it draws the decorations
''' with GDI+. The returned value is the index of the first character that did not fit, so the
''' caller can pass it back as FromCharPos for the next page.
''' </summary>
Public Class RichTextBoxCls2
    Inherits System.Windows.Forms.RichTextBox
    ''' <summary>
    ''' The ANSI alias is harmless here because every call passes only integers and pointers, never
    ''' strings.
    ''' </summary>
    Private Declare Function SendMessage Lib "USER32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr

    Private FromCharPosSave As Int32
    Private ToCharPosSave As Int32
    Private HeaderSave As String
    Private FooterSave As String
    Private PageYesNoSave As Boolean
    Private PageNumberSave As Integer
    Private BorderTypeSave As Integer
    Private TodayYesNoSave As Boolean

    ''' <summary>
    ''' The string is converted with CInt, so a non-numeric value throws and a fractional one is
    ''' rounded.
    ''' </summary>
    Public WriteOnly Property FromCharPos() As String
        Set(ByVal Value As String)
            FromCharPosSave = CInt(Value)
        End Set
    End Property
    Public WriteOnly Property ToCharPos() As String
        Set(ByVal Value As String)
            ToCharPosSave = CInt(Value)
        End Set
    End Property
    Public WriteOnly Property Header() As String
        Set(ByVal Value As String)
            HeaderSave = Value
        End Set
    End Property
    Public WriteOnly Property TodayYesNo() As Boolean
        Set(ByVal Value As Boolean)
            TodayYesNoSave = Value
        End Set
    End Property
    Public WriteOnly Property Footer() As String
        Set(ByVal Value As String)
            FooterSave = Value
        End Set
    End Property
    Public WriteOnly Property PageYesNo() As Boolean
        Set(ByVal Value As Boolean)
            PageYesNoSave = Value
        End Set
    End Property
    Public WriteOnly Property PageNumber() As Integer
        Set(ByVal Value As Integer)
            PageNumberSave = Value
        End Set
    End Property

    Public WriteOnly Property BorderType() As Integer
        Set(ByVal Value As Integer)
            BorderTypeSave = Value
        End Set
    End Property


    ''' <summary>
    ''' A twip is 1/1440 inch, so one hundredth of an inch is 14.4 twips; a margin of 100 becomes
    ''' 1440.
    ''' </summary>
    Private Const TwipsPerHundredthInch As Double = 14.4
    Private Const WM_USER As Integer = &H400
    Private Const EM_FORMATRANGE As Integer = WM_USER + 57  '&H439 (1081)

    Private Structure CHARRANGE
        Public cpMin As Int32
        Public cpMax As Int32
    End Structure

    Private Structure RECT
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32
    End Structure

    ''' <summary>
    ''' The field order must match the Win32 FORMATRANGE layout, because the structure is marshaled
    ''' byte for byte into unmanaged memory.
    ''' </summary>
    Private Structure FORMATRANGE
        Public hdc As IntPtr 'long
        Public hdcTarget As IntPtr 'long
        Public rc As RECT
        Public rcPage As RECT
        Public chrg As CHARRANGE
    End Structure

    Public Function Print(ByVal e As System.Drawing.Printing.PrintPageEventArgs) As Integer

        Dim HeaderFont As New Drawing.Font("MS UI Gothic", 9, FontStyle.Regular)
        Dim FooterFont As New Drawing.Font("MS UI Gothic", 10, FontStyle.Regular)


        Dim chrg As CHARRANGE
        chrg.cpMin = FromCharPosSave '開始位置
        chrg.cpMax = ToCharPosSave '終了位置

        Dim hdc As IntPtr 'long
        Dim wp As IntPtr 'long
        Dim lp As IntPtr 'long

        Dim rd As New RECT
        Dim rc As New RECT

        Dim Result As New System.IntPtr
        Dim fr As New FORMATRANGE

        ' rd bounds where the text is laid out, which is the margins; rc is the whole page. Both
        ' are in twips, as EM_FORMATRANGE requires.
        rd.Top = CInt(e.MarginBounds.Top * TwipsPerHundredthInch)
        rd.Bottom = CInt(e.MarginBounds.Bottom * TwipsPerHundredthInch)
        rd.Left = CInt(e.MarginBounds.Left * TwipsPerHundredthInch)
        rd.Right = CInt(e.MarginBounds.Right * TwipsPerHundredthInch)

        rc.Top = CInt(e.PageBounds.Top * TwipsPerHundredthInch)
        rc.Bottom = CInt(e.PageBounds.Bottom * TwipsPerHundredthInch)
        rc.Left = CInt(e.PageBounds.Left * TwipsPerHundredthInch)
        rc.Right = CInt(e.PageBounds.Right * TwipsPerHundredthInch)


        ' While the HDC is held, the Graphics object must not be used for drawing, so all GDI+
        ' decoration comes after ReleaseHdc.
        hdc = e.Graphics.GetHdc() ' **
        With fr
            .chrg = chrg
            .hdc = hdc
            .hdcTarget = hdc
            .rc = rd
            .rcPage = rc
        End With

        wp = System.IntPtr.Zero
        ' A nonzero wParam makes the control actually render, not just measure.
        wp = New System.IntPtr(1) ' WPARAM wParam = 1 : TRUE

        lp = System.IntPtr.Zero
        ' The unmanaged copy must stay alive until SendMessage returns and is freed right after.
        lp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(System.Runtime.InteropServices.Marshal.SizeOf(fr))
        System.Runtime.InteropServices.Marshal.StructureToPtr(fr, lp, False)

        Result = System.IntPtr.Zero
        Result = SendMessage(Me.Handle, EM_FORMATRANGE, wp, lp)
        ' A zero lParam frees the formatting data the control cached for this DC.
        SendMessage(Me.Handle, EM_FORMATRANGE, System.IntPtr.Zero, System.IntPtr.Zero)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(lp)
        e.Graphics.ReleaseHdc(hdc) ' **

        Dim leftMargin As Integer = e.MarginBounds.Left
        Dim topMargin As Integer = e.MarginBounds.Top
        Dim contentWidth As Integer = e.MarginBounds.Width
        Dim contentHeight As Integer = e.MarginBounds.Height

        ' The decorations sit 10 units outside the margin box, above and below it.
        Dim Topp As Integer = topMargin - 10
        Dim Bottom As Integer = topMargin + e.MarginBounds.Height + 10
        Dim Left As Integer = leftMargin
        Dim Right As Integer = leftMargin + e.MarginBounds.Width


        ' The header is measured and drawn with the 10-point font. Its bottom lands 3 units above
        ' Topp.
        Dim HeaderStringHeight As SizeF = e.Graphics.MeasureString(HeaderSave, FooterFont)
        e.Graphics.DrawString(HeaderSave, FooterFont, Brushes.Black, leftMargin + 10, Topp - CInt(HeaderStringHeight.Height) - 3)

        If TodayYesNoSave = True Then

            ' In a custom format string, "/" is replaced by the current culture's date separator.
            ' The date is right-aligned against the right margin.
            Dim todaystring As String = DateAndTime.Today.ToString("yyyy/MM/dd")

            Dim todaystringStringHeight As SizeF = e.Graphics.MeasureString(todaystring, HeaderFont)
            e.Graphics.DrawString(todaystring, HeaderFont, Brushes.Black, leftMargin + contentWidth - CInt(todaystringStringHeight.Width) - 3, Topp - CInt(todaystringStringHeight.Height) - 3)

        End If

        ' Any value other than 1, 2 or 3 draws no border.
        Select Case BorderTypeSave
            Case 1
                ' The rectangle runs from Left-20 to Right+10 horizontally.
                e.Graphics.DrawRectangle(Pens.Gray, New Rectangle(Left - 20, Topp, Right - (Left - 30), Bottom - Topp))

            Case 2

                ' A rounded frame with 10-unit corner radii (20-unit arc boxes), spanning from
                ' Left-20 to Right+30.
                Dim path As New Drawing2D.GraphicsPath()

                path.AddArc(New Rectangle(Left - 20, Topp, 20, 20), 180, 90)
                path.AddLine(New Point(Left + 10 - 20, Topp), New Point(Right - 10 + 30, Topp))
                path.AddArc(New Rectangle(Right - 20 + 30, Topp, 20, 20), 270, 90)

                path.AddLine(New Point(Right + 30, Topp + 10), New Point(Right + 30, Bottom - 10))
                path.AddArc(New Rectangle(Right - 20 + 30, Bottom - 20, 20, 20), 0, 90)

                path.AddLine(New Point(Right - 10 + 30, Bottom), New Point(Left + 10 - 20, Bottom))
                path.AddArc(New Rectangle(Left - 20, Bottom - 20, 20, 20), 90, 90)

                path.AddLine(New Point(Left - 20, Bottom - 10), New Point(Left - 20, Topp + 10))

                e.Graphics.DrawPath(Pens.Gray, path)
                path.Dispose()

            Case 3
                e.Graphics.DrawLine(Pens.Gray, Left, Topp, Right, Topp)
                e.Graphics.DrawLine(Pens.Gray, Left, Bottom, Right, Bottom)
        End Select

        Dim FooterString1 As String = ""
        ' For example, with PageNumber 3 and Footer "X", the text becomes "Page 3", then three
        ' ideographic spaces, then "X". It is right-aligned 20 units below the bottom margin,
        ' using the 9-point font.
        If PageYesNoSave = True Then FooterString1 = "Page " & PageNumberSave

        FooterString1 = FooterString1 & "　　　" & FooterSave

        Dim footerStringHeight As SizeF = e.Graphics.MeasureString(FooterString1, HeaderFont)
        e.Graphics.DrawString(FooterString1, HeaderFont, Brushes.Black, leftMargin + contentWidth - CInt(footerStringHeight.Width) - 3, topMargin + contentHeight + 20)

        ' Both fonts are created on every call, so they are disposed here to avoid leaking GDI
        ' handles across pages.
        HeaderFont.Dispose()
        FooterFont.Dispose()
        Return Result.ToInt32
    End Function

End Class
