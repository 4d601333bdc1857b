' STAND-IN for PDFlib_dotnet.PDFlib, the .NET class of PDFlib, a commercial PDF library that no
' registry here serves. It holds only the members that SelmeRen calls, in the form it calls them,
' and hands the PDF writing and the standard fonts' metrics on to PdfPig. It has no licence to
' grant: it takes no "serial" key, and every page it writes carries a small evaluation mark, as
' an unlicensed PDFlib does.
Public Class PDFlib

    Private builder As PdfDocumentBuilder
    Private page As PdfPageBuilder
    Private pdfBuffer As Byte()

    Private ReadOnly fontNames As New List(Of String)
    Private ReadOnly fonts As New List(Of PdfDocumentBuilder.AddedFont)
    Private ReadOnly metrics As New List(Of AdobeFontMetrics)
    Private currentFont As Integer
    Private currentSize As Double
    Private textX, textY, lineX, lineY As Double
    Private underline, overline, strikeout As Boolean
    Private hasCurrentPoint As Boolean
    Private layoutKey As String
    Private layout As List(Of (Text As String, Width As Double, Last As Boolean))

    Private ReadOnly images As New List(Of (Data As Byte(), Width As Integer, Height As Integer))
    Private ReadOnly bookmarks As New List(Of (Text As String, Parent As Integer, Page As Integer))

#Region "Document and pages"
    ' The document is built in memory; close() finishes it into buffer.
    Public Sub open_file(ByVal filename As String)
        builder = New PdfDocumentBuilder(New MemoryStream(), True, PdfWriterType.Default, 1.7, New WinAnsiFontWriter())
    End Sub

    ' PdfPig declares its standard fonts with StandardEncoding; their text here is in WinAnsiEncoding.
    Private Class WinAnsiFontWriter
        Inherits TokenWriter
        Protected Overrides Sub WriteName(ByVal name As NameToken, ByVal outputStream As Stream)
            MyBase.WriteName(If(name.Equals(NameToken.StandardEncoding), NameToken.WinAnsiEncoding, name), outputStream)
        End Sub
    End Class

    ' key is Creator, Author, Title, Subject or Keywords.
    Public Sub set_info(ByVal key As String, ByVal value As String)
        CallByName(builder.DocumentInformation, key, CallType.Let, value)
    End Sub

    Public Sub close()
        If bookmarks.Count > 0 Then builder.Bookmarks = New Bookmarks(BookmarkNodes(0, 0))
        pdfBuffer = builder.Build()
    End Sub

    Public ReadOnly Property buffer As Byte()
        Get
            Return pdfBuffer
        End Get
    End Property

    Public Sub begin_page(ByVal width As Double, ByVal height As Double)
        page = builder.AddPage(width, height)
        ' The evaluation mark, in a graphics state of its own.
        Add(Push.Value)
        Add(New SetNonStrokeColorDeviceGray(0.5))
        page.AddText("Unlicensed evaluation copy", 5, New PdfPoint(4, 4), fonts(findfont("Helvetica", "winansi", 0)))
        Add(Pop.Value)
    End Sub

    Public Sub end_page()
        page = Nothing
    End Sub

    ' serial is the licence key, which the stand-in ignores; the line switches act on show().
    Public Sub set_parameter(ByVal key As String, ByVal value As String)
        Select Case key
            Case "underline" : underline = (value = "true")
            Case "overline" : overline = (value = "true")
            Case "strikeout" : strikeout = (value = "true")
        End Select
    End Sub

    Public Sub set_value(ByVal key As String, ByVal value As Double)
        If key = "textrendering" Then Add(New SetTextRenderingMode(CInt(value)))
    End Sub

    ' An outline entry that opens the current page, under the entry whose id is parent (0: top).
    Public Function add_bookmark(ByVal text As String, ByVal parent As Integer, ByVal open As Integer) As Integer
        bookmarks.Add((text, parent, builder.Pages.Count))
        Return bookmarks.Count
    End Function

    Private Function BookmarkNodes(ByVal parent As Integer, ByVal level As Integer) As List(Of BookmarkNode)
        Dim nodes As New List(Of BookmarkNode)
        For id = 1 To bookmarks.Count
            Dim entry = bookmarks(id - 1)
            If entry.Parent = parent Then
                nodes.Add(New DocumentBookmarkNode(entry.Text, level, New ExplicitDestination(entry.Page, ExplicitDestinationType.FitPage, ExplicitDestinationCoordinates.Empty), BookmarkNodes(id, level + 1)))
            End If
        Next
        Return nodes
    End Function
#End Region

#Region "Text"
    ' A standard PDF font by its name, such as Helvetica-Bold or Times-Italic.
    Public Function findfont(ByVal fontname As String, ByVal encoding As String, ByVal embed As Integer) As Integer
        Dim index As Integer = fontNames.IndexOf(fontname)
        If index >= 0 Then Return index
        Dim standardFont As Standard14Font
        If Not Standard14.IsFontInStandard14(fontname) OrElse Not [Enum].TryParse(fontname.Replace("-", ""), standardFont) Then
            Throw New ArgumentException("Font '" & fontname & "' is not a standard PDF font")
        End If
        fontNames.Add(fontname)
        fonts.Add(builder.AddStandard14Font(standardFont))
        metrics.Add(Standard14.GetAdobeFontMetrics(standardFont))
        Return fonts.Count - 1
    End Function

    Public Sub setfont(ByVal font As Integer, ByVal fontsize As Double)
        currentFont = font
        currentSize = fontsize
    End Sub

    Public Function stringwidth(ByVal text As String, ByVal font As Integer, ByVal fontsize As Double) As Double
        Return WinAnsi(text).Sum(Function(code) metrics(font).CharacterMetrics(WinAnsiEncoding.Instance.GetName(code)).Width.X) * fontsize / 1000
    End Function

    Public Sub set_text_pos(ByVal x As Double, ByVal y As Double)
        textX = x
        textY = y
    End Sub

    Public Sub show(ByVal text As String)
        ShowAt(text, textX, textY, 0)
    End Sub

    Public Sub show_xy(ByVal text As String, ByVal x As Double, ByVal y As Double)
        lineX = x
        lineY = y
        ShowAt(text, x, y, 0)
    End Sub

    ' One line (the font size) below the start of the last show_xy or continue_text.
    Public Sub continue_text(ByVal text As String)
        lineY -= currentSize
        ShowAt(text, lineX, lineY, 0)
    End Sub

    ' Lays text out in the box whose lower left corner is (left, bottom), breaking lines at spaces
    ' and line breaks; a word wider than the box takes a line of its own. Each line is one font
    ' size high, the first baseline one font size below the top. Returns how many characters did
    ' not fit; "blind" measures and draws nothing.
    Public Function show_boxed(ByVal text As String, ByVal left As Double, ByVal bottom As Double, ByVal width As Double, ByVal height As Double, ByVal hmode As String, ByVal feature As String) As Integer
        text = If(text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        ' create_text grows a box around the same text one point at a time, so the last layout is kept.
        Dim key As String = String.Join(vbTab, text, currentFont, currentSize, width)
        If key <> layoutKey Then
            layoutKey = key
            layout = New List(Of (Text As String, Width As Double, Last As Boolean))
            Dim space As Double = stringwidth(" ", currentFont, currentSize)
            For Each paragraph In text.Split(vbLf)
                Dim line As String = Nothing
                Dim lineWidth As Double = 0
                For Each word In paragraph.Split(" "c)
                    Dim wordWidth As Double = stringwidth(word, currentFont, currentSize)
                    If line Is Nothing Then
                        line = word
                        lineWidth = wordWidth
                    ElseIf lineWidth + space + wordWidth > width Then
                        layout.Add((line, lineWidth, False))
                        line = word
                        lineWidth = wordWidth
                    Else
                        line &= " " & word
                        lineWidth += space + wordWidth
                    End If
                Next
                layout.Add((line, lineWidth, True))
            Next
        End If
        Dim count As Integer = CInt(Math.Min(layout.Count, Math.Floor(height / currentSize)))
        Dim used As Integer = 0
        For i = 0 To count - 1
            Dim line = layout(i)
            used += line.Text.Length + 1
            If feature = "blind" Then Continue For
            Dim y As Double = bottom + height - (i + 1) * currentSize
            Select Case LCase(hmode)
                Case "right"
                    ShowAt(line.Text, left + width - line.Width, y, 0)
                Case "center"
                    ShowAt(line.Text, left + (width - line.Width) / 2, y, 0)
                Case "justify"
                    ' Every line but a paragraph's last is stretched to the box width at its spaces.
                    Dim spaces As Integer = line.Text.Length - line.Text.Replace(" ", "").Length
                    ShowAt(line.Text, left, y, If(line.Last OrElse spaces = 0, 0, (width - line.Width) / spaces))
                Case Else
                    ShowAt(line.Text, left, y, 0)
            End Select
        Next
        Return If(count = layout.Count, 0, text.Length - used)
    End Function

    ' Shows text from the baseline point (x, y) with each space widened by wordSpacing, draws the
    ' lines that are switched on, and moves the text position to the text's end.
    Private Sub ShowAt(ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal wordSpacing As Double)
        Dim codes As Byte() = WinAnsi(text)
        Dim width As Double = stringwidth(text, currentFont, currentSize) + wordSpacing * codes.Count(Function(code) code = 32)
        If codes.Length > 0 Then
            Add(New SetWordSpacing(wordSpacing))
            ' AddText with no text opens the text object at (x, y) in the font; the codes are shown in it.
            page.AddText("", currentSize, New PdfPoint(x, y), fonts(currentFont))
            page.CurrentStream.Operations.Insert(page.CurrentStream.Operations.Count - 1, New ShowText(codes))
        End If
        If underline Then rect(x, y - currentSize * 0.15, width, currentSize * 0.05)
        If overline Then rect(x, y + currentSize * 0.75, width, currentSize * 0.05)
        If strikeout Then rect(x, y + currentSize * 0.3, width, currentSize * 0.05)
        If underline OrElse overline OrElse strikeout Then fill()
        textX = x + width
        textY = y
    End Sub

    ' The codes of the text in PDFlib's "winansi", the Windows code page 1252. Nothing is the empty text;
    ' control characters, such as line breaks, and characters that the code page lacks are neither shown
    ' nor measured.
    Private Shared ReadOnly codePage As Text.Encoding = CodePagesEncodingProvider.Instance.GetEncoding(1252, New EncoderReplacementFallback(""), DecoderFallback.ExceptionFallback)

    Private Shared Function WinAnsi(ByVal text As String) As Byte()
        Return codePage.GetBytes(New String(If(text, "").Where(Function(c) Not Char.IsControl(c)).ToArray()))
    End Function
#End Region

#Region "Graphics"
    ' fstype is fill, stroke or both; colorspace is rgb (c1 to c3) or gray (c1).
    Public Sub setcolor(ByVal fstype As String, ByVal colorspace As String, ByVal c1 As Double, ByVal c2 As Double, ByVal c3 As Double, ByVal c4 As Double)
        If colorspace = "gray" Then
            If fstype <> "stroke" Then Add(New SetNonStrokeColorDeviceGray(c1))
            If fstype <> "fill" Then Add(New SetStrokeColorDeviceGray(c1))
        Else
            If fstype <> "stroke" Then Add(New SetNonStrokeColorDeviceRgb(c1, c2, c3))
            If fstype <> "fill" Then Add(New SetStrokeColorDeviceRgb(c1, c2, c3))
        End If
    End Sub

    Public Sub setlinewidth(ByVal width As Double)
        Add(New SetLineWidth(width))
    End Sub

    Public Sub moveto(ByVal x As Double, ByVal y As Double)
        Add(New BeginNewSubpath(x, y))
        hasCurrentPoint = True
    End Sub

    Public Sub lineto(ByVal x As Double, ByVal y As Double)
        Add(New AppendStraightLineSegment(x, y))
    End Sub

    Public Sub rect(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double)
        Add(New AppendRectangle(x, y, width, height))
        hasCurrentPoint = True
    End Sub

    ' A counter-clockwise arc around (x, y) from alpha to beta degrees, in Bezier pieces of at most
    ' 90 degrees; a current point is joined to its start by a line.
    Public Sub arc(ByVal x As Double, ByVal y As Double, ByVal r As Double, ByVal alpha As Double, ByVal beta As Double)
        Dim pieces As Integer = Math.Max(1, CInt(Math.Ceiling((beta - alpha) / 90)))
        Dim sweep As Double = (beta - alpha) / pieces * Math.PI / 180
        Dim a0 As Double = alpha * Math.PI / 180
        Dim k As Double = 4 / 3 * Math.Tan(sweep / 4) * r
        If hasCurrentPoint Then
            lineto(x + r * Math.Cos(a0), y + r * Math.Sin(a0))
        Else
            moveto(x + r * Math.Cos(a0), y + r * Math.Sin(a0))
        End If
        For i = 1 To pieces
            Dim a1 As Double = a0 + sweep
            Add(New AppendDualControlPointBezierCurve(x + r * Math.Cos(a0) - k * Math.Sin(a0), y + r * Math.Sin(a0) + k * Math.Cos(a0),
                                                      x + r * Math.Cos(a1) + k * Math.Sin(a1), y + r * Math.Sin(a1) - k * Math.Cos(a1),
                                                      x + r * Math.Cos(a1), y + r * Math.Sin(a1)))
            a0 = a1
        Next
    End Sub

    Public Sub stroke()
        Add(StrokePath.Value)
        hasCurrentPoint = False
    End Sub

    Public Sub fill()
        Add(FillPathNonZeroWinding.Value)
        hasCurrentPoint = False
    End Sub

    Public Sub save()
        Add(Push.Value)
    End Sub

    Public Sub restore()
        Add(Pop.Value)
    End Sub

    Public Sub translate(ByVal tx As Double, ByVal ty As Double)
        Add(New ModifyCurrentTransformationMatrix(New Double() {1, 0, 0, 1, tx, ty}))
    End Sub

    Public Sub rotate(ByVal phi As Double)
        Dim a As Double = phi * Math.PI / 180
        Add(New ModifyCurrentTransformationMatrix(New Double() {Math.Cos(a), Math.Sin(a), -Math.Sin(a), Math.Cos(a), 0, 0}))
    End Sub

    Public Sub scale(ByVal sx As Double, ByVal sy As Double)
        Add(New ModifyCurrentTransformationMatrix(New Double() {sx, 0, 0, sy, 0, 0}))
    End Sub

    Private Sub Add(ByVal operation As IGraphicsStateOperation)
        page.CurrentStream.Operations.Add(operation)
    End Sub
#End Region

#Region "Images"
    ' A JPEG file; its size in pixels is taken as points.
    Public Function open_image_file(ByVal imagetype As String, ByVal filename As String, ByVal stringparam As String, ByVal intparam As Integer) As Integer
        Try
            Dim data As Byte() = File.ReadAllBytes(filename)
            ' The size stands in the start-of-frame segment, markers C0 to CF but C4, C8 and CC.
            Dim i As Integer = 2
            Do While data(0) = &HFF AndAlso data(1) = &HD8 AndAlso data(i) = &HFF
                Dim marker As Byte = data(i + 1)
                If marker >= &HC0 AndAlso marker <= &HCF AndAlso marker <> &HC4 AndAlso marker <> &HC8 AndAlso marker <> &HCC Then
                    images.Add((data, data(i + 7) * 256 + data(i + 8), data(i + 5) * 256 + data(i + 6)))
                    Return images.Count - 1
                End If
                i += 2 + data(i + 2) * 256 + data(i + 3)
            Loop
            Throw New InvalidDataException("no JPEG frame found")
        Catch ex As Exception
            Throw New IOException("Cannot open image file '" & filename & "': " & ex.Message, ex)
        End Try
    End Function

    ' key is imagewidth or imageheight.
    Public Function get_value(ByVal key As String, ByVal modifier As Double) As Double
        Return If(key = "imagewidth", images(CInt(modifier)).Width, images(CInt(modifier)).Height)
    End Function

    Public Sub place_image(ByVal image As Integer, ByVal x As Double, ByVal y As Double, ByVal scale As Double)
        With images(image)
            page.AddJpeg(.Data, New PdfRectangle(x, y, x + .Width * scale, y + .Height * scale))
        End With
    End Sub

    Public Sub close_image(ByVal image As Integer)
        images(image) = Nothing
    End Sub
#End Region

End Class
