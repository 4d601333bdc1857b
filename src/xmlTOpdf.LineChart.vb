' Draws a line chart into the PDF through PDFlib from an XML element whose PLOTLINE children hold
' PLOTPOINT values, placed using the shared Params layout dictionary. A dry run (DRAW false) only
' moves Params("current_y") down by the chart's height plus depth, so layout can be measured
' before anything is drawn. When drawing, a first pass over the children finds the largest value
' and the longest series. A gridline spacing and value interval are then chosen from those, and
' the y axis, its labels and the optional grid are drawn. A second pass draws each series as a
' line with an optional shadow and markers, and a third labels the x axis from the first series
' before Params("current_y") is set below the chart.
Imports System
Imports System.Xml.XPath
Imports PDFlib_dotnet
Imports System.Collections.Generic

Partial Public Class xmlTOpdf
    ''' <summary>
    ''' Params supplies pagewidth, pagemargin, current_x and current_y and gets current_y back;
    ''' params2 holds all chart-local state, including scratch keys such as temp and text that are
    ''' reused between phases.
    ''' </summary>
    Private Sub create_linechart(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
        Dim p_node, a_node As Object, p As Double, j As Long, pp As Object
        Dim params2 As New Dictionary(Of Object, Object)
        ' Non-numeric or missing attributes fall back to defaults: depth 0, height 100 and the
        ' full width between the margins.
        If Not IsNumeric(Node.getAttribute("depth")) Then params2("depth") = 0 Else params2("depth") = Node.getAttribute("depth")
        If Not IsNumeric(Node.getAttribute("height")) Then params2("height") = 100 Else params2("height") = Node.getAttribute("height")
        ' pwidth is a percentage of the width between margins; with pagewidth 600, margin 50 and
        ' pwidth 50 the chart is CInt(500 * 50 / 100) = 250 wide.
        If Not IsNumeric(Node.getAttribute("pwidth")) Then params2("width") = Params("pagewidth") - (Params("pagemargin") * 2) Else params2("width") = CInt(((Params("pagewidth") - (Params("pagemargin") * 2)) * Node.getAttribute("pwidth")) / 100)
        If Node.getAttribute("transparent") <> "" AndAlso Node.getAttribute("transparent") Then params2("transparent") = True Else params2("transparent") = False
        ' grid and plot are true only when the attribute is non-empty and converts to True.
        If Not (Node.getAttribute("grid") <> "" AndAlso Node.getAttribute("grid")) Then params2("grid") = False Else params2("grid") = True
        If Not (Node.getAttribute("plot") <> "" AndAlso Node.getAttribute("plot")) Then params2("plot") = False Else params2("plot") = True
        Select Case UCase(Node.getAttribute("gridformat"))
            Case "PERCENT" : params2("gridformat") = "percent"
            Case "CURRENCY" : params2("gridformat") = "currency"
            Case Else : params2("gridformat") = "normal"
        End Select
        ' RIGHT puts the chart's right edge at the right margin, CENTER centres it on the page,
        ' and anything else starts it at the left margin.
        Select Case UCase(Node.getAttribute("align"))
            Case "RIGHT" : params2("current_x") = Params("current_x") + Params("pagewidth") - Params("pagemargin") - params2("width")
            Case "CENTER" : params2("current_x") = Params("current_x") + (Params("pagewidth") / 2) - (params2("width") / 2)
            Case Else : params2("current_x") = Params("current_x") + Params("pagemargin")
        End Select
        ' Checked against PDFPARAMS rather than Params, and before the dry-run branch, so a chart
        ' taller than the page height less seven margins is skipped in both modes and current_y is
        ' left unchanged.
        If CLng(params2("height")) > PDFPARAMS("pageheight") - (7 * PDFPARAMS("pagemargin")) Then 'not enough space
            Exit Sub
        End If
        If Not DRAW Then
            ' Equals the bottom edge the draw path computes and hands back at the end, so a dry
            ' run and a real run advance the layout identically.
            Params("current_y") = Params("current_y") - params2("height") - params2("depth") 'dry run
            Exit Sub
        End If
        params2("pointcount") = 0
        params2("slicecount") = 0
        ' i is the vertical distance between gridlines; it starts at 10 and only grows while the
        ' interval search runs.
        params2("i") = 10
        params2("linecount") = CInt(SafeDivide(params2("i"), params2("height")))
        params2("max") = 0
        ' Bottom of the plot area; the depth is reserved below the chart for the shadow offset.
        params2("current_y") = Params("current_y") - params2("height") - params2("depth")
        For Each p_node In Node.childNodes
            If p_node.NodeType = XmlNodeType.Element Then
                Select Case UCase(p_node.Name)
                    Case "PLOTLINE" 'collect set
                        params2("temp") = 0
                        For Each a_node In p_node.childNodes()
                            If a_node.NodeType = XmlNodeType.Element Then
                                ' temp counts every element child, not only PLOTPOINT, so
                                ' slicecount is the element count of the longest PLOTLINE and sets
                                ' the number of x positions.
                                params2("temp") += 1
                                Select Case UCase(a_node.Name)
                                    Case "PLOTPOINT"
                                        params2("pointcount") += 1
                                        If Not IsNumeric(a_node.InnerText) Then
                                            ' Non-numeric text is overwritten with 0 in the XML
                                            ' node itself, so the later passes read 0 for that
                                            ' point.
                                            a_node.InnerText = 0
                                        ElseIf CDbl(a_node.InnerText) > params2("max") Then
                                            params2("max") = CDbl(a_node.InnerText)
                                        End If
                                End Select
                            End If
                        Next
                        If params2("temp") > params2("slicecount") Then params2("slicecount") = params2("temp")
                End Select
            End If
        Next
        params2("temp") = 0
        ' An empty or all-zero chart keeps max at 1 so the scale has a non-zero top.
        If params2("max") = 0 Then params2("max") = 1
        params2("interval") = SafeDivide(params2("linecount"), params2("max"))
        ' base10 is ten raised to the rounded base-10 logarithm of interval: an interval of 2.5
        ' gives CInt(0.398) = 0 and base10 1, while 40 gives CInt(1.6) = 2 and base10 100.
        params2("base10") = 10 ^ CInt(Math.Log(params2("interval")) / Math.Log(10))
        ' The SafeDivide result q becomes Math.Round(q + 0.5) times base10, so q = 2.3 gives 3 *
        ' base10 and tick values are whole multiples of base10.
        params2("interval") = Math.Round(SafeDivide(params2("base10"), params2("interval")) + 0.5) * params2("base10")
        ' While the labelled range (linecount - 1) * interval still exceeds max, gridlines are
        ' spread one unit further apart and the interval is recomputed; with height 100 and i =
        ' 11, linecount becomes CInt(9.09) = 9.
        While (((params2("linecount") - 1) * params2("interval")) > params2("max"))
            params2("i") += 1
            params2("linecount") = CInt(params2("height") / params2("i"))
            params2("interval") = SafeDivide(params2("linecount"), params2("max"))
            params2("base10") = 10 ^ CInt(Math.Log(params2("interval")) / Math.Log(10))
            params2("interval") = Math.Round(SafeDivide(params2("base10"), params2("interval")) + 0.5) * params2("base10")
        End While
        PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
        PDFLIB.setfont(PDFLIB.findfont("Helvetica", "winansi", 0), 5)
        ' The label for max is formatted only to measure its width; the axis moves right by that
        ' width plus 5 so the y labels fit to its left.
        Select Case UCase(params2("gridformat"))
            Case "PERCENT" : params2("text") = FormatPercent(params2("max") / 100, 0, TriState.True, TriState.False, TriState.UseDefault)
            Case "CURRENCY" : params2("text") = FormatCurrency(params2("max"), 0, TriState.True, TriState.False, TriState.UseDefault)
            Case "NORMAL" : params2("text") = FormatNumber(params2("max"), 0, TriState.True, TriState.False, TriState.UseDefault)
        End Select
        params2("current_x") = params2("current_x") + PDFLIB.stringwidth(params2("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) + 5
        ' The plot width shrinks by the label width, the 4-point inset used for x positions, the
        ' depth and 5 more, so the shadow stays inside the allotted width.
        params2("width") = params2("width") - PDFLIB.stringwidth(params2("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) - 4 - params2("depth") - 5
        params2("spacing") = SafeDivide(params2("slicecount") - 1, params2("width"))
        PDFLIB.moveto(params2("current_x"), params2("current_y"))
        PDFLIB.lineto(params2("current_x"), params2("current_y") + params2("height"))
        PDFLIB.stroke()
        ' The bound is padded so that the top gridline is still reached.
        For p = 0 To params2("height") + (params2("linecount") / 2) Step (params2("height") / params2("linecount"))
            ' temp starts at 0 and climbs by interval per gridline, so labels read 0, interval, 2
            ' * interval and so on.
            Select Case UCase(params2("gridformat"))
                Case "PERCENT" : params2("text") = FormatPercent(params2("temp") / 100, 0, TriState.True, TriState.False, TriState.UseDefault)
                Case "CURRENCY" : params2("text") = FormatCurrency(params2("temp"), 0, TriState.True, TriState.False, TriState.UseDefault)
                Case "NORMAL" : params2("text") = FormatNumber(params2("temp"), 0, TriState.True, TriState.False, TriState.UseDefault)
            End Select
            PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
            PDFLIB.set_text_pos(params2("current_x") - (PDFLIB.stringwidth(params2("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) + 5), params2("current_y") + p - 2)
            PDFLIB.show(params2("text"))
            ' With grid on, the tick becomes a light grey line across the full plot width;
            ' otherwise it is a 4-point black tick centred on the axis.
            If params2("grid") Then PDFLIB.setcolor("both", "rgb", 0.7, 0.7, 0.7, 0.0)
            PDFLIB.moveto((params2("current_x") - 2), params2("current_y") + p)
            If params2("grid") Then PDFLIB.lineto((params2("current_x") + 4 + params2("width")), params2("current_y") + p) Else PDFLIB.lineto((params2("current_x") + 2), params2("current_y") + p)
            PDFLIB.stroke()
            params2("temp") += params2("interval")
        Next
        ' Undoes the last increment so temp holds the top gridline's value, which is the
        ' full-height value every point is scaled against.
        params2("temp") -= params2("interval")
        params2("color") = 0
        p = 0
        For Each p_node In Node.childNodes()
            If p_node.NodeType = XmlNodeType.Element Then
                Select Case UCase(p_node.Name)
                    Case "PLOTLINE"
                        j = 0
                        ' plotline maps element index j to the point's y coordinate, so the main
                        ' line and markers can be drawn after the shadow.
                        Dim plotline As New Dictionary(Of Object, Object)
                        For Each a_node In p_node.childNodes()
                            If a_node.NodeType = XmlNodeType.Element Then
                                Select Case UCase(a_node.Name)
                                    Case "PLOTPOINT"
                                        plotline(j) = params2("current_y") + (params2("height") * SafeDivide(params2("temp"), a_node.InnerText))
                                        ' A non-zero depth draws a thick shadow line in the
                                        ' rr/gg/bb shade, shifted down by half the depth, before
                                        ' the main line.
                                        If params2("depth") <> 0 Then
                                            If j = 0 Then
                                                PDFLIB.setcolor("both", "rgb", COLORS(params2("color"))("rr"), COLORS(params2("color"))("gg"), COLORS(params2("color"))("bb"), 0.0)
                                                PDFLIB.setlinewidth(params2("depth"))
                                                PDFLIB.moveto(params2("current_x") + 4 + (params2("spacing") * j), params2("current_y") + (params2("height") * SafeDivide(params2("temp"), a_node.InnerText)) - (params2("depth") / 2))
                                            Else
                                                PDFLIB.lineto(params2("current_x") + 4 + (params2("spacing") * j), params2("current_y") + (params2("height") * SafeDivide(params2("temp"), a_node.InnerText)) - (params2("depth") / 2))
                                            End If
                                        End If
                                End Select
                                ' j advances for every child element, so x positions follow the
                                ' element's position in the series.
                                j += 1
                            End If
                        Next
                        ' The shadow path is stroked only when depth is set and at least one
                        ' element was visited.
                        If params2("depth") <> 0 And j > 0 Then PDFLIB.stroke()
                        j = 0
                        ' The main series line is 1 point wide in the r/g/b colour, starting with
                        ' moveto at key 0 and joining later keys with lineto.
                        For Each pp In plotline.Keys
                            If pp = 0 Then
                                PDFLIB.setlinewidth(1)
                                PDFLIB.setcolor("both", "rgb", COLORS(params2("color"))("r"), COLORS(params2("color"))("g"), COLORS(params2("color"))("b"), 0.0)
                                PDFLIB.moveto(params2("current_x") + 4 + (params2("spacing") * pp), plotline(pp))
                            Else
                                PDFLIB.lineto(params2("current_x") + 4 + (params2("spacing") * pp), plotline(pp))
                            End If
                            j += 1
                        Next
                        If j > 0 Then PDFLIB.stroke()
                        If params2("plot") Then
                            j = 0
                            For Each pp In plotline.Keys
                                PDFLIB.setcolor("both", "rgb", COLORS(params2("color"))("rr"), COLORS(params2("color"))("gg"), COLORS(params2("color"))("bb"), 0.0)
                                ' Markers are filled circles whose radius equals depth, centred 1
                                ' point below the line, so with depth 0 they have no size.
                                PDFLIB.arc(params2("current_x") + 4 + (params2("spacing") * pp), plotline(pp) - 1, params2("depth"), 0, 360)
                                PDFLIB.fill()
                            Next
                        End If
                        p += 1
                        ' Series colours cycle through COLORS, wrapping to the first entry after
                        ' the last.
                        params2("color") += 1
                        If params2("color") = COLORS.Count Then params2("color") = 0
                End Select
            End If
        Next
        params2("color") = 0
        p = 0
        ' Exit For stops after the first PLOTLINE, so x-axis labels come only from the first
        ' series and p is always 0 inside it.
        For Each p_node In Node.childNodes()
            If p_node.NodeType = XmlNodeType.Element Then
                Select Case UCase(p_node.Name)
                    Case "PLOTLINE"
                        j = 0
                        For Each a_node In p_node.childNodes()
                            If a_node.NodeType = XmlNodeType.Element Then
                                Select Case UCase(a_node.Name)
                                    Case "PLOTPOINT"
                                        If p = 0 Then
                                            If IsNull(a_node.getAttribute("name")) Then params2("text") = "" Else params2("text") = a_node.getAttribute("name")
                                            ' Names over 10 characters are cut to their first 7
                                            ' plus "...", giving exactly 10 characters.
                                            If Len(params2("text")) > 10 Then params2("text") = Mid(params2("text"), 1, 7) & "..."
                                            PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
                                            PDFLIB.setfont(PDFLIB.findfont("Helvetica", "winansi", 0), 5)
                                            ' Each label is centred under its point's x position,
                                            ' 7 points below the baseline.
                                            PDFLIB.show_xy(params2("text"), params2("current_x") + 4 + (params2("spacing") * j) - (PDFLIB.stringwidth(params2("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) / 2), params2("current_y") - 7)
                                        End If
                                End Select
                                ' j counts every element child, matching the x positions used for
                                ' the series lines.
                                j += 1
                            End If
                        Next
                        p += 1
                        params2("color") += 1
                        If params2("color") = COLORS.Count Then params2("color") = 0
                        Exit For
                End Select
            End If
        Next
        ' The x axis is drawn last, across the plot width, over the bottom gridline.
        PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
        PDFLIB.moveto(params2("current_x"), params2("current_y"))
        PDFLIB.lineto(params2("current_x") + 4 + params2("width"), params2("current_y"))
        PDFLIB.stroke()
        ' Hands the chart's bottom edge back so the next element is placed below it.
        Params("current_y") = params2("current_y")
        Params("current_x") = Params("current_x")
    End Sub
End Class
