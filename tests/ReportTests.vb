' A letter page is 612 by 792 with a 25 point margin; content starts at y = 699 under the header
' and the address block, and a line of 8 point text has its baseline 8 below its top.
Public Class ReportTests

    ''' <summary>
    ''' Render passes this as the progress object, and the report sets Min, Max and Position on it.
    ''' </summary>
    Public Class Progress
        Public Property Min As Integer
        Public Property Max As Integer
        Public Property Position As Integer
    End Class

    ''' <summary>
    ''' The header, address block, stamp, seal, privilege line and footer all appear around the body
    ''' text.
    ''' </summary>
    <Fact>
    Public Sub TextReport_CarriesHeaderAddressAndFooter()
        Using pdf = Render("<report reference=""REF-42"" stamp=""Received"" seal=""Sealed""><text>Hello from the report</text></report>")
            Dim page = pdf.GetPage(1)
            For Each expected In {"Hello from the report", "Legalbill", "REF-42", "100 Sample Road", "Received", "Sealed", "PRIVILEGED AND CONFIDENTIAL", "Thank you."}
                Assert.Contains(expected, page.Text)
            Next
            ' The first page carries no page number.
            Assert.DoesNotContain("Page 1", page.Text)
            ' The reference ends 3 points inside the right margin, and the stamp at the margin.
            Assert.Equal(584, EndOf(page, "REF-42").X, 1)
            Assert.Equal(587, EndOf(page, "Received").X, 1)
            ' Body text starts at 699, so its baseline is at 699 - 8 = 691.
            Assert.Equal(691, StartOf(page, "Hello").Y, 1)
        End Using
    End Sub

    ''' <summary>
    ''' A named size is turned for landscape, so A4 at 595 by 842 points becomes 842 by 595.
    ''' </summary>
    <Fact>
    Public Sub PageSize_NamedSizeTurnsForLandscape_ElseAttributesSetSizeAndMargin()
        Using pdf = Render("<report pagesize=""A4"" layout=""landscape""><text>x</text></report>")
            Assert.Equal(842, pdf.GetPage(1).Width)
            Assert.Equal(595, pdf.GetPage(1).Height)
        End Using
        ' An unknown size name falls back to the width, height and margin attributes.
        Using pdf = Render("<report pagesize=""unknown"" pagewidth=""500"" pageheight=""700"" pagemargin=""40""><text>Margin</text></report>")
            Dim page = pdf.GetPage(1)
            Assert.Equal(500, page.Width)
            Assert.Equal(700, page.Height)
            Assert.Equal(40, StartOf(page, "Margin").X, 1)
            ' A filled band in 0.4/0.6/0.6 runs between the margins, from 40 to 500 - 40 = 460.
            Assert.Contains(Paths(page, True, 0.4, 0.6, 0.6), Function(band) Math.Abs(band.Left - 40) < 0.1 AndAlso Math.Abs(band.Right - 460) < 0.1)
        End Using
    End Sub

    ''' <summary>
    ''' Each page gets the watermark as letters drawn in stroke mode that spell DRAFT.
    ''' </summary>
    <Fact>
    Public Sub Watermark_IsOutlinedAndTurned50DegreesOnEveryPage()
        Using pdf = Render("<report watermark=""DRAFT""><text>One</text><pagebreak/><text>Two</text></report>")
            Assert.Equal(2, pdf.NumberOfPages)
            For Each page In pdf.GetPages()
                Dim outlined = page.Letters.Where(Function(l) l.RenderingMode = TextRenderingMode.Stroke).ToList()
                Assert.Equal("DRAFT", String.Concat(outlined.Select(Function(l) l.Value)))
                Dim first = outlined.First().StartBaseLine, last = outlined.Last().StartBaseLine
                ' The angle from the first to the last outlined letter's baseline start, in
                ' degrees, must round to 50.
                Assert.Equal(50, Math.Atan2(last.Y - first.Y, last.X - first.X) * 180 / Math.PI, 0)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Heading text is bold and centred at 612 / 2 = 306, on a bar 562 wide and 12 high.
    ''' </summary>
    <Fact>
    Public Sub Heading_IsBoldAndCentredOnItsBar()
        Using pdf = Render("<report><heading>Summary</heading></report>")
            Dim page = pdf.GetPage(1)
            Assert.Contains("Bold", Find(page, "Summary").FontName)
            Assert.Equal(306, (StartOf(page, "Summary").X + EndOf(page, "Summary").X) / 2, 1)
            Assert.Contains(Paths(page, True, 1, 1, 0.9333), Function(bar) Math.Abs(bar.Width - 562) < 0.1 AndAlso Math.Abs(bar.Height - 12) < 0.1 AndAlso Math.Abs(bar.Top - 699) < 0.1)
        End Using
    End Sub

    <Fact>
    Public Sub LineAndBreak_DrawARuleAndMoveDown()
        Using pdf = Render("<report><text>Above</text><line height=""3""/><br height=""30""/><text>Below</text><br/><text>Last</text></report>")
            Dim page = pdf.GetPage(1)
            ' The rule sits under the text and leaves a gap of its own height below it.
            Assert.Contains(Paths(page, True, 0, 0, 0), Function(rule) Math.Abs(rule.Width - 562) < 0.1 AndAlso Math.Abs(rule.Height - 3) < 0.1 AndAlso Math.Abs(rule.Top - 691) < 0.1)
            ' Above's 8 point line, the 3 point rule, its 3 point gap and then the 30 point break
            ' separate the two baselines.
            Assert.Equal(8 + 3 + 3 + 30, StartOf(page, "Above").Y - StartOf(page, "Below").Y, 1)
            ' A br without a height moves down 10, plus the 8 of the next line.
            Assert.Equal(10 + 8, StartOf(page, "Below").Y - StartOf(page, "Last").Y, 1)
        End Using
    End Sub

    ''' <summary>
    ''' Trim 10 keeps seven characters and adds three dots, so the long text becomes Trimmed...
    ''' </summary>
    <Fact>
    Public Sub Text_TrimsAlignsBreaksAndUnderlines()
        Using pdf = Render("<report><text trim=""10"">Trimmed to ten characters</text><text textalign=""right"">Right</text><text>First\nSecond</text><text underline=""true"">Under</text></report>")
            Dim page = pdf.GetPage(1)
            Assert.Contains("Trimmed...", page.Text)
            Assert.DoesNotContain("Trimmed to", page.Text)
            Assert.Equal(587, EndOf(page, "Right").X, 1)
            Assert.Equal(8, StartOf(page, "First").Y - StartOf(page, "Second").Y, 1)
            Dim under = Find(page, "Under").BoundingBox
            ' The underline is a black filled path at the word's left, lying within 2 points below
            ' its bottom.
            Assert.Contains(Paths(page, True, 0, 0, 0), Function(line) Math.Abs(line.Left - under.Left) < 1 AndAlso line.Top < under.Bottom AndAlso line.Top > under.Bottom - 2)
        End Using
    End Sub

    <Fact>
    Public Sub Text_EmptyIsSkippedAndLettersBeyondAsciiKeepTheirGlyphsAndWidths()
        ' Visual Basic reads “ and ” as quotation marks, so they are given by their code.
        Dim text = "Müller café € – " & ChrW(&H201C) & "quoted" & ChrW(&H201D) & " naïve ½ ©"
        ' The empty text and heading come first, and the same text then follows in Helvetica and
        ' in Times-Italic.
        Using pdf = Render($"<report><text></text><heading/><text>{text}</text><text font=""Times-Italic"">{text}</text></report>")
            Dim page = pdf.GetPage(1)
            Dim shown = String.Concat(page.Letters.Select(Function(l) l.Value))
            Dim at = -1
            For Each font In {Standard14Font.Helvetica, Standard14Font.TimesItalic}
                ' Searching from one past the last match finds the Helvetica copy first and the
                ' Times-Italic copy second.
                at = shown.IndexOf(text, at + 1)
                Assert.True(at >= 0, $"{text} in {font}")
                Dim letters = page.Letters.Skip(at).Take(text.Length)
                Dim metrics = Standard14.GetAdobeFontMetrics(font)
                ' The expected width sums each glyph's advance from the font metrics, in
                ' thousandths, times 8 / 1000 for 8 point text; a 500 unit glyph spans 4 points.
                Dim width = text.Sum(Function(c) metrics.CharacterMetrics(GlyphList.AdobeGlyphList.UnicodeCodePointToName(AscW(c))).Width.X) * 8 / 1000
                ' Comparing the baseline start with the end to two decimals checks that non-ASCII
                ' letters keep the metrics' widths.
                Assert.Equal(width, letters.Last().EndBaseLine.X - letters.First().StartBaseLine.X, 2)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PageBreak_StartsANewPageUnlessItsValueStillFits()
        ' A pagebreak with value 10 starts no new page because 10 more points still fit, while the
        ' bare one does.
        Using pdf = Render("<report><text>One</text><pagebreak value=""10""/><text>Still</text><pagebreak/><text>Two</text></report>")
            Assert.Equal(2, pdf.NumberOfPages)
            Assert.Contains("Still", pdf.GetPage(1).Text)
            Assert.DoesNotContain("Page", pdf.GetPage(1).Text)
            Assert.Contains("Two", pdf.GetPage(2).Text)
            Assert.Contains("Page 2", pdf.GetPage(2).Text)
            ' Content on a new page starts again at 691.
            Assert.Equal(691, StartOf(pdf.GetPage(2), "Two").Y, 1)
        End Using
    End Sub

    <Fact>
    Public Sub Content_FlowsOntoANewPageAboveTheFooter()
        ' A hundred 8 point lines overflow one page, so the rest continue on page 2 in order.
        Dim xml = "<report>" & String.Concat(Enumerable.Range(1, 100).Select(Function(i) $"<text>Line{i}</text>")) & "</report>"
        Using pdf = Render(xml)
            Assert.Equal(2, pdf.NumberOfPages)
            Dim lines = pdf.GetPages().SelectMany(Function(p) p.GetWords()).Where(Function(w) w.Text.StartsWith("Line")).ToList()
            Assert.Equal(Enumerable.Range(1, 100).Select(Function(i) $"Line{i}"), lines.Select(Function(w) w.Text))
            ' No line's bottom goes below 25 + 75 - 3 = 97 points.
            Assert.True(lines.All(Function(w) w.BoundingBox.Bottom > 25 + 75 - 3))
            Dim firstOnPage2 = pdf.GetPage(2).GetWords().First(Function(w) w.Text.StartsWith("Line")).Text
            Assert.Equal(691, StartOf(pdf.GetPage(2), firstOnPage2).Y, 1)
        End Using
    End Sub

    <Fact>
    Public Sub Table_LaysOutRowsAndRepeatsItsHeaderOnTheNextPage()
        ' Ninety rows plus a header row need a second page.
        Dim rows = String.Concat(Enumerable.Range(1, 90).Select(Function(i) $"<tr><td><text>Row{i}</text></td><td><text>{i * 10}</text></td></tr>"))
        Using pdf = Render($"<report><table><tr header=""true""><td><text>Item</text></td><td><text>Amount</text></td></tr>{rows}</table></report>")
            Assert.Equal(2, pdf.NumberOfPages)
            Dim page = pdf.GetPage(1)
            ' Two cells share the width between the margins, and the padding of 4 puts the second at 310.
            Assert.Equal(StartOf(page, "Item").Y, StartOf(page, "Amount").Y)
            Assert.Equal(310, StartOf(page, "Amount").X, 1)
            Dim page2 = pdf.GetPage(2)
            Dim firstRow = page2.GetWords().First(Function(w) w.Text.StartsWith("Row"))
            ' Page 2 repeats the header above its first row.
            Assert.True(StartOf(page2, "Item").Y > firstRow.Letters(0).StartBaseLine.Y)
            Dim all = pdf.GetPages().SelectMany(Function(p) p.GetWords()).Where(Function(w) w.Text.StartsWith("Row")).Select(Function(w) w.Text)
            Assert.Equal(Enumerable.Range(1, 90).Select(Function(i) $"Row{i}"), all)
        End Using
    End Sub

    <Fact>
    Public Sub Bookmark_NestsUnderItsParentAndOpensItsPage()
        ' Section names Chapter as its parent and lies after a page break, so it nests under
        ' Chapter and opens page 2.
        Using pdf = Render("<report><bookmark reference=""ch"">Chapter</bookmark><pagebreak/><bookmark reference=""sec"" parent=""ch"">Section</bookmark></report>")
            Dim marks As Bookmarks = Nothing
            Assert.True(pdf.TryGetBookmarks(marks, False))
            Dim chapter = Assert.IsType(Of DocumentBookmarkNode)(marks.Roots.Single())
            Assert.Equal("Chapter", chapter.Title)
            Assert.Equal(1, chapter.PageNumber)
            Dim section = Assert.IsType(Of DocumentBookmarkNode)(chapter.Children.Single())
            Assert.Equal("Section", section.Title)
            Assert.Equal(2, section.PageNumber)
        End Using
    End Sub

    <Fact>
    Public Sub Progress_CountsElementsAndEndsAtMax()
        ' Position starts at 99, so the assertions show that the report sets it.
        Dim progress As New Progress With {.Position = 99}
        ' The comment is not an element, so only text, br and line count, and Max and Position end
        ' at 3.
        Render("<report><text>a</text><!-- not an element --><br/><line/></report>", progress).Dispose()
        Assert.Equal(0, progress.Min)
        Assert.Equal(3, progress.Max)
        Assert.Equal(3, progress.Position)
    End Sub

    <Fact>
    Public Sub GetPDFXML_IsTheXmlTheReportWasBuiltFrom()
        ' GetPDFXML returns the markup string passed to CreateReport unchanged.
        Dim xml = "<report><text>x</text></report>"
        Dim report As New SelmeRen.xmlTOpdf("")
        report.CreateReport(xml)
        Assert.Equal(xml, report.GetPDFXML())
    End Sub

    <Fact>
    Public Sub UnreadableXml_GivesAReportThatStatesTheError()
        ' The text element is never closed, so parsing fails, and the expected message comes from
        ' XmlDocument parsing the same markup.
        Dim xml = "<report><text>x</report>"
        Dim expected = Assert.Throws(Of XmlException)(Sub() Call New XmlDocument().LoadXml(xml)).Message
        ' Render does not throw; the report prints the parse message on a page that still carries
        ' its header text.
        Using pdf = Render(xml)
            Assert.Contains(expected, pdf.GetPage(1).Text)
            Assert.Contains("Legalbill", pdf.GetPage(1).Text)
        End Using
    End Sub

End Class
