' Lays out two XML elements of the PDF output: explicit page breaks and pie charts drawn through
' PDFLIB. Both take the shared Params dictionary, which holds the cursor (current_x, current_y)
' and page geometry (pagewidth, pagemargin), plus a DRAW flag. A page break acts only when DRAW is
' true. When DRAW is false, the pie chart only moves current_y down by the space it would take;
' when true, it draws the chart and moves current_y down by the same amount, so both passes stay
' in step. Chart colours come from the COLORS palette, and the height limit comes from PDFPARAMS.
Partial Public Class xmlTOpdf


    'PIECHART

#Region "ADD ELEMENTS"

    'PAGE BREAK
    Private Sub create_pagebreak(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)

        ' Only the drawing pass acts here: a non-numeric value always starts a new page, while a
        ' numeric value does so only when it exceeds current_y by more than 75. For example, with
        ' current_y at 200 a value of 300 breaks (300 > 275) but 250 does not.
        If DRAW = True Then
            If IsNumeric(Node.getAttribute("value")) = False Then
                PDFLIB.end_page()
                create_page(Params)
            Else
                If Node.getAttribute("value") > Params.Item("current_y") + 75 Then
                    PDFLIB.end_page()
                    create_page(Params)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Settings are gathered in the local chart dictionary, whose counters (slicecount, total,
    ''' arcindex, temp, color) are reset for each call before any drawing.
    ''' </summary>
    Private Sub create_piechart(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
        Dim chart As New Dictionary(Of Object, Object)
        Dim child As Object
        Dim current_index As Long

        ' A missing or non-numeric tilt falls back to 3; tilt also multiplies every y coordinate
        ' passed to PDFLIB while the vertical scale is in effect.
        If IsNumeric(Node.getAttribute("tilt")) = False Then
            chart("tilt") = 3
        Else
            chart("tilt") = Node.getAttribute("tilt")
        End If

        If IsNumeric(Node.getAttribute("pwidth")) = False Then
            chart("width") = SafeDivide(chart("tilt"), Params.Item("pagewidth") - (Params.Item("pagemargin") * 2))
        Else
            ' pwidth is a percentage of the width between the margins, truncated by CInt before
            ' tilt is applied. For example, a 600 page with 20 margins and pwidth 50 gives 280.
            chart("width") = SafeDivide(chart("tilt"), CInt((Params.Item("pagewidth") - (Params.Item("pagemargin") * 2)) * Node.getAttribute("pwidth") / 100))
        End If

        If IsNumeric(Node.getAttribute("depth")) = False Then
            chart("depth") = 0
        Else
            chart("depth") = Node.getAttribute("depth")
        End If

        ' Any non-empty transparent value is converted to Boolean; a true value makes slices
        ' stroked outlines instead of filled wedges.
        If Node.getAttribute("transparent") <> "" AndAlso Node.getAttribute("transparent") Then
            chart("transparent") = True
        Else
            chart("transparent") = False
        End If

        ' An align other than RIGHT or CENTER, including a missing one, offsets from the left
        ' margin by half the tilted width. CENTER ignores both the width and the margin.
        Select Case UCase(Node.getAttribute("align"))
            Case "RIGHT"
                chart("current_x") = Params.Item("current_x") + Params.Item("pagewidth") - Params.Item("pagemargin") - (chart("tilt") * chart("width") / 2)
            Case "CENTER"
                chart("current_x") = Params.Item("current_x") + Params.Item("pagewidth") / 2
            Case Else
                chart("current_x") = Params.Item("current_x") + Params.Item("pagemargin") + (chart("tilt") * chart("width") / 2)
        End Select


        ' A chart taller than the page height minus seven margins is skipped without drawing or
        ' moving current_y. With height 842 and margin 20, the limit is 702, so width 300 plus
        ' depth 10 fits.
        If chart("width") + chart("depth") > PDFPARAMS.Item("pageheight") - (7 * PDFPARAMS.Item("pagemargin")) Then
        Else
            If DRAW = False Then
                'active col - x col
                Params.Item("current_y") = Params.Item("current_y") - chart("width") - chart("depth")
            Else

                chart("slicecount") = 0
                chart("total") = 0
                chart("arcindex") = 0
                chart("temp") = 0
                ' The chart centre sits half a width below the cursor, so the disc spans downward
                ' from current_y.
                chart("current_y") = Params.Item("current_y") - (chart("width") / 2)


                For Each child In Node.childNodes

                    If child.NodeType = XmlNodeType.Element Then


                        Select Case UCase(child.Name)
                            Case "SLICE"
                                chart("slicecount") = chart("slicecount") + 1

                                ' Non-numeric slice text is overwritten with 0 in the XML node
                                ' itself. Later passes then skip that slice through their zero
                                ' check, and it takes no colour.
                                If Not IsNumeric(child.InnerText) Then
                                    child.InnerText = 0
                                Else
                                    chart("total") = chart("total") + CDbl(child.InnerText)

                                End If
                        End Select
                    End If

                Next

                PDFLIB.scale(1, SafeDivide(chart("tilt"), 1))

                ' Side layers are drawn from the deepest offset upward with the rr/gg/bb colour
                ' keys, so the top face drawn afterward lies over them. Depth 4 gives offsets 3, 2
                ' and 1; depth 0 or 1 draws no side layer.
                For current_index = (chart("depth") - 1) To 1 Step -1


                    chart("color") = 0 : For Each child In Node.childNodes

                        If child.NodeType = XmlNodeType.Element Then

                            Select Case UCase(child.Name)
                                Case "SLICE"
                                    If IsNumeric(child.InnerText) Then
                                        If CDbl(child.InnerText) <> 0 Then
                                            ' Each slice is a wedge from the previous end angle
                                            ' held in temp to the running arcindex. The lineto
                                            ' back to the centre closes it before it is stroked or
                                            ' filled.
                                            chart("arcindex") = chart("arcindex") + SafeDivide(chart("total"), CDbl(child.InnerText)) * 360
                                            '
                                            PDFLIB.setcolor("both", "rgb", COLORS(chart("color"))("rr"), COLORS(chart("color"))("gg"), COLORS(chart("color"))("bb"), 0)
                                            PDFLIB.arc(chart("current_x"), chart("tilt") * (chart("current_y") - current_index), chart("tilt") * ((chart("width") / 2)), chart("temp"), chart("arcindex"))

                                            PDFLIB.lineto(chart("current_x"), chart("tilt") * (chart("current_y") - current_index))

                                            If chart("transparent") Then
                                                PDFLIB.stroke()
                                            Else
                                                PDFLIB.fill()
                                            End If

                                            chart("temp") = chart("arcindex")

                                            chart("color") = chart("color") + 1
                                            ' Colours cycle through COLORS and restart at index 0
                                            ' after the last entry.
                                            If chart("color") = COLORS.Count Then
                                                chart("color") = 0
                                            End If
                                        End If
                                    End If
                            End Select
                        End If


                    Next

                Next

                ' The top face is drawn at offset 0 with the r/g/b colour keys, after all side
                ' layers.
                chart("color") = 0 : For Each child In Node.childNodes

                    If child.NodeType = XmlNodeType.Element Then

                        Select Case UCase(child.Name)
                            Case "SLICE"
                                If IsNumeric(child.InnerText) Then
                                    If CDbl(child.InnerText) <> 0 Then
                                        chart("arcindex") = chart("arcindex") + SafeDivide(chart("total"), CDbl(child.InnerText)) * 360
                                        PDFLIB.setcolor("both", "rgb", COLORS(chart("color"))("r"), COLORS(chart("color"))("g"), COLORS(chart("color"))("b"), 0)
                                        PDFLIB.arc(chart("current_x"), chart("tilt") * chart("current_y"), chart("tilt") * ((chart("width") / 2)), chart("temp"), chart("arcindex"))

                                        PDFLIB.lineto(chart("current_x"), chart("tilt") * chart("current_y"))

                                        If chart("transparent") Then
                                            PDFLIB.stroke()
                                        Else
                                            PDFLIB.fill()
                                        End If

                                        chart("temp") = chart("arcindex")
                                        chart("color") = chart("color") + 1
                                        If chart("color") = COLORS.Count Then
                                            chart("color") = 0
                                        End If
                                    End If
                                End If
                        End Select
                    End If

                Next

                ' current_y ends at the centre minus half a width minus depth. That equals the
                ' starting cursor less width plus depth, the same drop the measuring pass applies.
                PDFLIB.scale(1, chart("tilt")) : Params.Item("current_y") = chart("current_y") - (chart("width") / 2) - chart("depth") : Params.Item("current_x") = Params.Item("current_x")

            End If
        End If
    End Sub

#End Region

End Class
