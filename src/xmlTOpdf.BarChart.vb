' Renders a bar chart described by an XML node onto the PDF page through PDFLIB drawing calls. The
' routine reads layout attributes into a local style dictionary. It then either only reserves
' vertical space, or draws the axis, the scaled grid labels and a 3-D bar for each SLICE child.
' Layout state is shared through the Params dictionary: current_x and current_y come in, and
' current_y is moved down past the chart so the caller can place what follows. Bar colours come
' from the shared COLORS collection.
Partial Public Class xmlTOpdf
  ''' <summary>
  ''' Node is used late-bound through getAttribute and childNodes, and each child through NodeType,
  ''' Name and InnerText. When DRAW is False nothing is painted and only Params("current_y") is
  ''' lowered. Every derived value lives in LocalStyle, so arithmetic on its entries is late-bound
  ''' too.
  ''' </summary>
  Private Sub create_barchart(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
    Dim LocalStyle As New Dictionary(Of Object, Object)
    Dim w As Long, slice As Object, x As Double
    ' Each numeric attribute that is absent or not numeric falls back to a default: depth 0,
    ' height 100, spacing 10, columnwidth 0 (computed later) and clustered 0 (no grouping).
    If Not IsNumeric(Node.getAttribute("depth")) Then
      LocalStyle("depth") = 0
    Else
      LocalStyle("depth") = Node.getAttribute("depth")
    End If
    If Not IsNumeric(Node.getAttribute("height")) Then
      LocalStyle("height") = 100
    Else
      LocalStyle("height") = Node.getAttribute("height")
    End If
    ' pwidth is a percentage of the printable width between the two page margins; pagewidth 600
    ' and pagemargin 50 give 500, and pwidth 40 gives CInt(500 * 40 / 100) = 200.
    If Not IsNumeric(Node.getAttribute("pwidth")) Then
      LocalStyle("width") = Params("pagewidth") - (Params("pagemargin") * 2)
    Else
      LocalStyle("width") = CInt(((Params("pagewidth") - (Params("pagemargin") * 2)) * Node.getAttribute("pwidth")) / 100)
    End If
    If Not IsNumeric(Node.getAttribute("spacing")) Then
      LocalStyle("spacing") = 10
    Else
      LocalStyle("spacing") = Node.getAttribute("spacing")
    End If
    If Not IsNumeric(Node.getAttribute("columnwidth")) Then
      LocalStyle("columnwidth") = 0
    Else
      LocalStyle("columnwidth") = Node.getAttribute("columnwidth")
    End If
    If Not IsNumeric(Node.getAttribute("clustered")) Then
      LocalStyle("clustered") = 0
    Else
      LocalStyle("clustered") = Node.getAttribute("clustered")
    End If
    ' AndAlso keeps an empty attribute from reaching the Boolean conversion, so a missing
    ' transparent or grid attribute leaves the flag False.
    If Node.getAttribute("transparent") <> "" AndAlso Node.getAttribute("transparent") Then LocalStyle("transparent") = True Else LocalStyle("transparent") = False
    If Not (Node.getAttribute("grid") <> "" AndAlso Node.getAttribute("grid")) Then LocalStyle("grid") = False Else LocalStyle("grid") = True
    ' Any gridformat other than percent or currency, including a missing one, becomes normal, so
    ' the label Select blocks below always match one case.
    Select Case UCase(Node.getAttribute("gridformat"))
      Case "PERCENT"
        LocalStyle("gridformat") = "percent"
      Case "CURRENCY"
        LocalStyle("gridformat") = "currency"
      Case Else
        LocalStyle("gridformat") = "normal"
    End Select
    ' current_x becomes the chart's left edge: the left margin by default, flush to the right
    ' margin for RIGHT, centred on the page for CENTER. With pagewidth 600, margin 50, width 200
    ' and incoming current_x 0, RIGHT gives 350 and CENTER gives 200.
    Select Case UCase(Node.getAttribute("align"))
      Case "RIGHT"
        LocalStyle("current_x") = Params("current_x") + Params("pagewidth") - Params("pagemargin") - LocalStyle("width")
      Case "CENTER"
        LocalStyle("current_x") = Params("current_x") + (Params("pagewidth") / 2) - (LocalStyle("width") / 2)
      Case Else
        LocalStyle("current_x") = Params("current_x") + Params("pagemargin")
    End Select
    ' A chart taller than the page height minus seven margins, read from PDFPARAMS rather than
    ' Params, gets neither branch: nothing is drawn and current_y stays where it was.
    If CLng(LocalStyle("height")) > PDFPARAMS("pageheight") - 7 * PDFPARAMS("pagemargin") Then
    Else
      If Not DRAW Then
        ' The measuring run lowers current_y by exactly what the drawing run does, so layout
        ' worked out before drawing matches the drawn page.
        Params("current_y") = Params("current_y") - LocalStyle("height") - LocalStyle("depth")
      Else
        ' temp accumulates each grid label's value; i is the starting vertical spacing in points
        ' between grid lines, and linecount is the number of grid intervals that fits in height.
        LocalStyle("temp") = 0
        LocalStyle("slicecount") = 0
        LocalStyle("i") = 10
        LocalStyle.Item("linecount") = CInt(SafeDivide(LocalStyle("i"), LocalStyle("height")))
        LocalStyle("max") = 0
        LocalStyle("current_y") = Params("current_y") - LocalStyle("height") - LocalStyle("depth")
        ' The first pass over SLICE children counts them and finds the largest value. A
        ' non-numeric slice has its text overwritten with 0 in the node itself, so the drawing
        ' pass draws it as a zero-height bar that still takes a column slot.
        For Each slice In Node.childNodes
          If slice.NodeType = XmlNodeType.Element Then
            Select Case UCase(slice.Name)
              Case "SLICE"
                LocalStyle("slicecount") = LocalStyle("slicecount") + 1
                If Not IsNumeric(slice.InnerText) Then
                  slice.InnerText = 0
                Else
                  If CDbl(slice.InnerText) > LocalStyle("max") Then LocalStyle("max") = CDbl(slice.InnerText)
                End If
            End Select
          End If
        Next
        ' With no positive values max would stay 0; forcing 1 keeps the scale and the logarithm
        ' below finite.
        If LocalStyle("max") = 0 Then LocalStyle("max") = 1
        LocalStyle.Item("interval") = SafeDivide(LocalStyle("linecount"), LocalStyle("max"))
        ' base10 is 10 raised to the nearest whole power of interval's decimal logarithm: an
        ' interval of 7.3 has log10 0.86, CInt makes that 1, so base10 is 10. The next line rounds
        ' interval to a multiple of base10.
        LocalStyle("base10") = 10 ^ CInt(Math.Log(LocalStyle("interval")) / Math.Log(10))
        LocalStyle.Item("interval") = Math.Round(SafeDivide(LocalStyle("base10"), LocalStyle("interval")) + 0.5) * LocalStyle("base10")
        ' The loop widens the spacing i one point at a time, cutting linecount = CInt(height / i),
        ' until (linecount - 1) * interval no longer exceeds max. With height 100, max 73 and
        ' interval 10: i 10 gives 10 lines and 90 > 73; i 11 gives 9 and 80 > 73; i 12 gives 8 and
        ' 70 ends the loop, so labels run 0 to 80.
        While (LocalStyle("linecount") - 1) * LocalStyle("interval") > LocalStyle("max")
          LocalStyle("i") = LocalStyle("i") + 1
          LocalStyle("linecount") = CInt(LocalStyle("height") / LocalStyle("i"))
          LocalStyle.Item("interval") = SafeDivide(LocalStyle("linecount"), LocalStyle("max"))
          LocalStyle("base10") = 10 ^ CInt(Math.Log(LocalStyle("interval")) / Math.Log(10))
          LocalStyle.Item("interval") = Math.Round(SafeDivide(LocalStyle("base10"), LocalStyle("interval")) + 0.5) * LocalStyle("base10")
        End While
        ' Axis labels are measured and drawn in 5-point Helvetica. The width of the max value's
        ' label sets how much room is kept left of the axis.
        PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
        PDFLIB.setfont(PDFLIB.findfont("Helvetica", "winansi", 0), 5)
        Select Case UCase(LocalStyle("gridformat"))
          Case "PERCENT"
            ' Percent labels divide by 100 first, so a value of 73 prints as 73%.
            LocalStyle("text") = FormatPercent(LocalStyle("max") / 100, 0, TriState.True, TriState.False, TriState.UseDefault)
          Case "CURRENCY"
            LocalStyle("text") = FormatCurrency(LocalStyle("max"), 0, TriState.True, TriState.False, TriState.UseDefault)
          Case "NORMAL"
            LocalStyle("text") = FormatNumber(LocalStyle("max"), 0, TriState.True, TriState.False, TriState.UseDefault)
        End Select
        ' The axis moves right by the label width plus 5 points. The plot width shrinks by that,
        ' by 4 points of padding before the first bar, by depth so the last bar's 3-D offset stays
        ' inside, and by a further 5.
        LocalStyle("current_x") = LocalStyle("current_x") + PDFLIB.stringwidth(LocalStyle("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) + 5
        LocalStyle("width") = LocalStyle("width") - PDFLIB.stringwidth(LocalStyle("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) - 4 - LocalStyle("depth") - 5
        ' A fixed columnwidth is clamped to 0..width. When one is given and columns plus spacing
        ' do not fill width exactly, spacing is zeroed so the next block recomputes it to spread
        ' the columns over the full width.
        If CDbl(LocalStyle("columnwidth")) > CDbl(LocalStyle("width")) Then LocalStyle("columnwidth") = LocalStyle("width")
        If CDbl(LocalStyle("columnwidth")) < 0 Then LocalStyle("columnwidth") = 0
        If (LocalStyle("spacing") + LocalStyle("columnwidth")) * LocalStyle("slicecount") <> LocalStyle("width") And LocalStyle("columnwidth") <> 0 Then LocalStyle("spacing") = 0
        ' A columnwidth of 0 means automatic: it is derived from slicecount and the width left
        ' after slicecount - 1 gaps of spacing.
        If LocalStyle("columnwidth") = 0 Then
          LocalStyle("columnwidth") = SafeDivide(LocalStyle("slicecount"), LocalStyle("width") - (LocalStyle("spacing") * (LocalStyle("slicecount") - 1)))
        End If
        If LocalStyle("spacing") = 0 Then
          LocalStyle("spacing") = SafeDivide(LocalStyle("slicecount") - 1, LocalStyle("width") - LocalStyle("columnwidth") * LocalStyle("slicecount"))
        End If
        ' Draws the vertical axis from the chart's base up to its full height.
        PDFLIB.moveto(LocalStyle("current_x"), LocalStyle("current_y"))
        PDFLIB.lineto(LocalStyle("current_x"), LocalStyle("current_y") + LocalStyle("height"))
        PDFLIB.stroke()
        ' With height 100 and linecount 10,
        ' lines fall at 0, 10, ..., 100. The extra linecount/2 in the bound keeps the top line in
        ' the loop.
        For x = 0 To LocalStyle("height") + (LocalStyle("linecount") / 2) Step LocalStyle("height") / LocalStyle("linecount")
          ' Each grid line gets a value label, right-aligned 5 points left of the axis and lowered
          ' 2 points to sit level with the line. temp steps by interval per line, so an interval
          ' of 10 gives labels 0, 10, 20 and so on.
          Select Case UCase(LocalStyle("gridformat"))
            Case "PERCENT"
              LocalStyle("text") = FormatPercent(LocalStyle("temp") / 100, 0, TriState.True, TriState.False, TriState.UseDefault)
            Case "CURRENCY"
              LocalStyle("text") = FormatCurrency(LocalStyle("temp"), 0, TriState.True, TriState.False, TriState.UseDefault)
            Case "NORMAL"
              LocalStyle("text") = FormatNumber(LocalStyle("temp"), 0, TriState.True, TriState.False, TriState.UseDefault)
          End Select
          ' Colour is reset to black on each pass because the previous pass's grid line leaves it
          ' grey.
          PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
          PDFLIB.set_text_pos(LocalStyle("current_x") - (PDFLIB.stringwidth(LocalStyle("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) + 5), LocalStyle("current_y") + x - 2)
          PDFLIB.show(LocalStyle("text"))
          If LocalStyle("grid") Then PDFLIB.setcolor("both", "rgb", 0.7, 0.7, 0.7, 0.0)
          PDFLIB.moveto(LocalStyle("current_x") - 2, LocalStyle("current_y") + x)
          ' With grid on, the line is grey and spans the whole plot width; otherwise it is a
          ' 4-point black tick straddling the axis.
          If LocalStyle("grid") Then
            PDFLIB.lineto(LocalStyle("current_x") + 4 + LocalStyle("width"), LocalStyle("current_y") + x)
          Else
            PDFLIB.lineto(LocalStyle("current_x") + 2, LocalStyle("current_y") + x)
          End If
          PDFLIB.stroke()
          LocalStyle("temp") = LocalStyle("temp") + LocalStyle("interval")
        Next
        ' After the loop temp is one interval past the top line. Stepping back gives the top grid
        ' line's value, the full-height scale for every bar; in the example above that is 80.
        LocalStyle("temp") = LocalStyle("temp") - LocalStyle("interval")
        ' w is the column index across drawn slices and color indexes COLORS; both restart at 0
        ' for this pass.
        LocalStyle("color") = 0
        w = 0
        For Each slice In Node.childNodes
          If slice.NodeType = XmlNodeType.Element Then
            Select Case UCase(slice.Name)
              Case "SLICE"
                If IsNumeric(slice.InnerText) Then
                  ' Clustered charts treat each run of clustered consecutive slices as one group.
                  ' step pulls each bar 4 points left per position inside its group, so bars
                  ' within a group sit closer together than spacing.
                  If LocalStyle("clustered") <> 0 Then
                    LocalStyle("step") = -4 * (w Mod LocalStyle("clustered"))
                    ' Each bar is two shapes. First comes the 3-D top-and-side shape in the
                    ' rr/gg/bb shade, reaching depth up and right from the front face. Then the
                    ' front rectangle in r/g/b is drawn over it, which must come second because
                    ' the closed side shape also spans the front face area. With transparent set,
                    ' both shapes are stroked instead of filled.
                    PDFLIB.setcolor("both", "rgb", COLORS(LocalStyle("color"))("rr"), COLORS(LocalStyle("color"))("gg"), COLORS(LocalStyle("color"))("bb"), 0.0)
                    PDFLIB.moveto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step"), LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step") + LocalStyle("depth"), LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText) + LocalStyle("depth"))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step") + LocalStyle("columnwidth") + LocalStyle("depth"), LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText) + LocalStyle("depth"))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step") + LocalStyle("columnwidth") + LocalStyle("depth"), LocalStyle("current_y") + LocalStyle("depth"))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step") + LocalStyle("columnwidth"), LocalStyle("current_y"))
                    If LocalStyle("transparent") Then PDFLIB.stroke() Else PDFLIB.fill()
                    PDFLIB.setcolor("both", "rgb", COLORS(LocalStyle("color"))("r"), COLORS(LocalStyle("color"))("g"), COLORS(LocalStyle("color"))("b"), 0.0)
                    PDFLIB.moveto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step"), LocalStyle("current_y"))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step"), LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step") + LocalStyle("columnwidth"), LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("step") + LocalStyle("columnwidth"), LocalStyle("current_y"))
                    If LocalStyle("transparent") Then PDFLIB.stroke() Else PDFLIB.fill()
                    ' Only a group's last bar gets a label, centred across the whole group. The x
                    ' starts at the group's first bar (w - clustered + 1) and adds half the group
                    ' span: clustered - 1 strides of spacing + columnwidth - 4, plus one
                    ' columnwidth. With clustered 3, spacing 10 and columnwidth 20 the span is 2 *
                    ' 26 + 20 = 72, so the centre sits 36 points right of the first bar.
                    If w Mod LocalStyle("clustered") = LocalStyle("clustered") - 1 Then
                      ' A Null name attribute gives an empty label. Names over 10 characters are
                      ' cut to 7 plus "...", so labels never exceed 10 characters.
                      If IsNull(slice.getAttribute("name")) Then LocalStyle("text") = "" Else LocalStyle("text") = slice.getAttribute("name")
                      If Len(LocalStyle("text")) > 10 Then LocalStyle("text") = Mid(LocalStyle("text"), 1, 7) & "..."
                      PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
                      PDFLIB.setfont(PDFLIB.findfont("Helvetica", "winansi", 0), 5)
                      PDFLIB.show_xy(LocalStyle("text"), LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * (w - LocalStyle("clustered") + 1) + ((LocalStyle("spacing") + LocalStyle("columnwidth") - 4) * (LocalStyle("clustered") - 1) + LocalStyle("columnwidth")) / 2 - PDFLIB.stringwidth(LocalStyle("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) / 2, LocalStyle("current_y") - 7)
                    End If
                    ' Colour advances per bar and wraps at clustered, so the same position in
                    ' every group shares a colour. It also wraps at COLORS.Count when the palette
                    ' is shorter than a group.
                    LocalStyle("color") = LocalStyle("color") + 1
                    w = w + 1
                    If LocalStyle("color") = LocalStyle("clustered") Then LocalStyle("color") = 0
                    If LocalStyle("color") = COLORS.Count Then LocalStyle("color") = 0
                  Else
                    ' Unclustered bars use the same two-shape drawing with no offset. Each is
                    ' labelled under its own centre, 7 points below the base line, and colours
                    ' cycle through all of COLORS.
                    PDFLIB.setcolor("both", "rgb", COLORS(LocalStyle("color"))("rr"), COLORS(LocalStyle("color"))("gg"), COLORS(LocalStyle("color"))("bb"), 0.0)
                    PDFLIB.moveto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w, LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("depth"), LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText) + LocalStyle("depth"))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("columnwidth") + LocalStyle("depth"), LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText) + LocalStyle("depth"))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("columnwidth") + LocalStyle("depth"), LocalStyle("current_y") + LocalStyle("depth"))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("columnwidth"), LocalStyle("current_y"))
                    If LocalStyle("transparent") Then PDFLIB.stroke() Else PDFLIB.fill()
                    PDFLIB.setcolor("both", "rgb", COLORS(LocalStyle("color"))("r"), COLORS(LocalStyle("color"))("g"), COLORS(LocalStyle("color"))("b"), 0.0)
                    PDFLIB.moveto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w, LocalStyle("current_y"))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w, LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("columnwidth"), LocalStyle("current_y") + LocalStyle("height") * SafeDivide(LocalStyle("temp"), slice.InnerText))
                    PDFLIB.lineto(LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("columnwidth"), LocalStyle("current_y"))
                    If LocalStyle("transparent") Then PDFLIB.stroke() Else PDFLIB.fill()
                    If IsNull(slice.getAttribute("name")) Then LocalStyle("text") = "" Else LocalStyle("text") = slice.getAttribute("name")
                    If Len(LocalStyle("text")) > 10 Then LocalStyle("text") = Mid(LocalStyle("text"), 1, 7) & "..."
                    PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
                    PDFLIB.setfont(PDFLIB.findfont("Helvetica", "winansi", 0), 5)
                    PDFLIB.show_xy(LocalStyle("text"), LocalStyle("current_x") + 4 + (LocalStyle("spacing") + LocalStyle("columnwidth")) * w + LocalStyle("columnwidth") / 2 - PDFLIB.stringwidth(LocalStyle("text"), PDFLIB.findfont("Helvetica", "winansi", 0), 5) / 2, LocalStyle("current_y") - 7)
                    LocalStyle("color") = LocalStyle("color") + 1
                    w = w + 1
                    If LocalStyle("color") = COLORS.Count Then LocalStyle("color") = 0
                  End If
                End If
            End Select
          End If
        Next
        ' Draws the black base line from the axis to the plot's right end, 4 points past width to
        ' match the bars' offset.
        PDFLIB.setcolor("both", "rgb", 0.0, 0.0, 0.0, 0.0)
        PDFLIB.moveto(LocalStyle("current_x"), LocalStyle("current_y"))
        PDFLIB.lineto(LocalStyle("current_x") + 4 + LocalStyle("width"), LocalStyle("current_y"))
        PDFLIB.stroke()
        ' current_y already sits height plus depth below the incoming position, the same amount
        ' the measuring run moves it.
        Params("current_y") = LocalStyle("current_y")
        Params("current_x") = Params("current_x")
      End If
    End If
  End Sub
End Class
