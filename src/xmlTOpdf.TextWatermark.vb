' Renders one text node of the input document as a wrapped text box on the current PDF page, and
' stamps a rotated outline watermark across the page. create_text merges the node's attributes
' with the inherited defaults in Params into a local dictionary. It then grows the box height one
' unit at a time, using a blind show_boxed call as a fit test. On a layout pass (DRAW false) it
' only advances Params("current_y"); otherwise it draws an optional color swatch and the text,
' then advances. Both routines draw through the shared PDFLIB object and read page size from
' PDFPARAMS.
Option Explicit On
Imports PDFlib_dotnet

Partial Public Class xmlTOpdf

#Region " BUILD Pieces "
    ''' <summary>
    ''' Params is shared with the caller: on success Params("current_y") is moved down by the final
    ''' box height, so consecutive nodes stack vertically.
    ''' </summary>
    Private Sub create_text(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)

        Dim NODE_PARAMS As New Dictionary(Of Object, Object)

        ' A numeric pwidth is a percentage of the usable width, e.g. pagewidth 600, pagemargin 50,
        ' pwidth 50 gives (600-100)*50/100 = 250.
        If Not IsNumeric(Node.getAttribute("pwidth")) Then
            NODE_PARAMS("width") = Params("pagewidth") - (Params("pagemargin") * 2)
        Else
            NODE_PARAMS("width") = CInt(((Params("pagewidth") - (Params("pagemargin") * 2)) * Node.getAttribute("pwidth")) / 100)
        End If
        If IsNumeric(Node.getAttribute("fontsize")) Then
            NODE_PARAMS("fontsize") = Node.getAttribute("fontsize")
        Else
            NODE_PARAMS("fontsize") = Params("fontsize")
        End If
        If IsNumeric(Node.getAttribute("trim")) Then
            NODE_PARAMS("trim") = Node.getAttribute("trim")
        Else
            NODE_PARAMS("trim") = Params("trim")
        End If
        If Not IsNumeric(Node.getAttribute("chartindex")) Then
            NODE_PARAMS("chartindex") = "x"
        Else
            NODE_PARAMS("chartindex") = Node.getAttribute("chartindex")
        End If
        If Not IsNumeric(Node.getAttribute("r")) Then
            NODE_PARAMS("r") = 0
        Else
            NODE_PARAMS("r") = Node.getAttribute("r")
        End If
        If Not IsNumeric(Node.getAttribute("g")) Then
            NODE_PARAMS("g") = 0
        Else
            NODE_PARAMS("g") = Node.getAttribute("g")
        End If
        If Not IsNumeric(Node.getAttribute("b")) Then
            NODE_PARAMS("b") = 0
        Else
            NODE_PARAMS("b") = Node.getAttribute("b")
        End If
        ' A non-empty value is converted to Boolean by late binding, so "true", "false" or numbers
        ' work, while other text fails the conversion; an empty attribute means off.
        If Node.getAttribute("underline") <> "" Then
            If Node.getAttribute("underline") Then
                NODE_PARAMS("underline") = True
            Else
                NODE_PARAMS("underline") = False
            End If
        Else
            NODE_PARAMS("underline") = False
        End If
        If Node.getAttribute("overline") <> "" Then
            If Node.getAttribute("overline") Then
                NODE_PARAMS("overline") = True
            Else
                NODE_PARAMS("overline") = False
            End If
        Else
            NODE_PARAMS("overline") = False
        End If
        If Node.getAttribute("strikeout") <> "" Then
            If Node.getAttribute("strikeout") Then
                NODE_PARAMS("strikeout") = True
            Else
                NODE_PARAMS("strikeout") = False
            End If
        Else
            NODE_PARAMS("strikeout") = False
        End If
        If Node.getAttribute("nobreak") <> "" Then
            If Node.getAttribute("nobreak") Then
                NODE_PARAMS("nobreak") = True
            Else
                NODE_PARAMS("nobreak") = False
            End If
        Else
            NODE_PARAMS("nobreak") = False
        End If
        If IsNull(Node.getAttribute("font")) Then
            NODE_PARAMS("font") = Params("font")
        Else
            NODE_PARAMS("font") = Node.getAttribute("font")
        End If
        If IsNull(Node.getAttribute("textalign")) Then
            NODE_PARAMS("textalign") = Params("textalign")
        Else
            NODE_PARAMS("textalign") = Node.getAttribute("textalign")
        End If
        NODE_PARAMS("text") = Node.InnerText
        NODE_PARAMS("textheight") = 1

        ' Centres the box on the page: with current_x 0, pagewidth 600 and width 500, x = 0 + 300
        ' - 250 = 50.
        NODE_PARAMS("current_x") = Params("current_x") + Params("pagewidth") / 2 - NODE_PARAMS("width") / 2
        NODE_PARAMS("current_y") = Params("current_y")

        ' A font size of 0 would make the fit loop and swatch meaningless, so it falls back to 8.
        If NODE_PARAMS("fontsize") = 0 Then NODE_PARAMS("fontsize") = 8
        ' A numeric chartindex reserves a square of side fontsize plus a 4-unit gap at the left
        ' for the swatch, shifting the box right and narrowing it by the same amount.
        If IsNumeric(NODE_PARAMS("chartindex")) Then
            NODE_PARAMS("current_x") = NODE_PARAMS("current_x") + NODE_PARAMS("fontsize") + 4
            NODE_PARAMS("width") = NODE_PARAMS("width") - NODE_PARAMS("fontsize") - 4
        End If


        ' Literal backslash-n sequences in the node text become real line breaks for show_boxed.
        NODE_PARAMS("text") = Replace(NODE_PARAMS("text"), "\n", vbCrLf)
        ' Cuts the text so that, with the ellipsis, it is exactly trim characters long, e.g. trim
        ' 10 on a 15-character text keeps 7 characters plus "...".
        If NODE_PARAMS("trim") > 0 Then
            If Len(NODE_PARAMS("text")) > CLng(NODE_PARAMS("trim")) Then
                NODE_PARAMS("text") = Mid(NODE_PARAMS("text"), 1, NODE_PARAMS("trim") - 3) + "..."
            End If
        End If
        ' Hard cap: anything over 2047 characters becomes 2044 characters plus "...", 2047 in
        ' total.
        If Len(NODE_PARAMS("text")) > 2047 Then
            NODE_PARAMS("text") = Mid(NODE_PARAMS("text"), 1, 2044) + "..."
        End If
        If NODE_PARAMS("text") IsNot Nothing Then
            NODE_PARAMS("words") = Split(NODE_PARAMS("text"), " ")
        Else
            NODE_PARAMS("words") = ""
        End If
        ' The longest space-separated word decides whether the text can be wrapped at all in this
        ' width.
        NODE_PARAMS("longest") = ""
        For Each word In NODE_PARAMS("words")
            If Len(word) > Len(NODE_PARAMS("longest")) Then
                NODE_PARAMS("longest") = word
            End If
        Next word


        ' A word wider than the box cannot be placed at any height, so the text is blanked rather
        ' than passed to the height loop below.
        If PDFLIB.stringwidth(NODE_PARAMS("longest"), PDFLIB.findfont(NODE_PARAMS("font"), "winansi", 0), NODE_PARAMS("fontsize")) > NODE_PARAMS("width") Then
            NODE_PARAMS("text") = ""
        End If
        PDFLIB.setfont(PDFLIB.findfont(NODE_PARAMS("font"), "winansi", 0), NODE_PARAMS("fontsize"))


        ' In "blind" mode show_boxed only measures and returns how many characters did not fit;
        ' the height rises by 1 until that count is 0. Empty text fits at once, leaving height 1.
        While PDFLIB.show_boxed(NODE_PARAMS("text"), _
                                NODE_PARAMS("current_x"), _
                                NODE_PARAMS("current_y") - NODE_PARAMS("textheight"), _
                                NODE_PARAMS("width"), _
                                NODE_PARAMS("textheight"), _
                                NODE_PARAMS("textalign"), _
                                "blind") <> 0
            NODE_PARAMS("textheight") = NODE_PARAMS("textheight") + 1
        End While


        ' A box taller than the page height minus seven margins (800 - 7*50 = 450 for an 800-high
        ' page with margin 50) is neither drawn nor counted, so current_y stays put.
        If NODE_PARAMS("textheight") > PDFPARAMS("pageheight") - (7 * PDFPARAMS("pagemargin")) Then
        ElseIf Not DRAW Then
            ' Layout pass: only the cursor moves, giving the caller the height this text will
            ' take.
            Params("current_y") = NODE_PARAMS("current_y") - NODE_PARAMS("textheight")
        Else
            If IsNumeric(NODE_PARAMS("chartindex")) Then
                ' The swatch is drawn only for an index inside COLORS; its square sits in the
                ' reserved left strip, starting one unit below current_y, filled in the chart
                ' color and then outlined in black.
                If CLng(NODE_PARAMS("chartindex")) >= 0 AndAlso CLng(NODE_PARAMS("chartindex")) < COLORS.Count Then
                    PDFLIB.setcolor("fill", "rgb", COLORS(CLng(NODE_PARAMS("chartindex")))("r"), COLORS(CLng(NODE_PARAMS("chartindex")))("g"), COLORS(CLng(NODE_PARAMS("chartindex")))("b"), 0)
                    PDFLIB.rect(NODE_PARAMS("current_x") - NODE_PARAMS("fontsize") - 4, NODE_PARAMS("current_y") - NODE_PARAMS("fontsize") - 1, NODE_PARAMS("fontsize"), NODE_PARAMS("fontsize"))
                    PDFLIB.fill()
                    PDFLIB.setcolor("stroke", "rgb", 0, 0, 0, 0)
                    PDFLIB.rect(NODE_PARAMS("current_x") - NODE_PARAMS("fontsize") - 4, NODE_PARAMS("current_y") - NODE_PARAMS("fontsize") - 1, NODE_PARAMS("fontsize"), NODE_PARAMS("fontsize"))
                    PDFLIB.stroke()
                End If
            End If
            ' Text color comes from r, g, b, each defaulting to 0, i.e. black.
            PDFLIB.setcolor("fill", "rgb", NODE_PARAMS("r"), NODE_PARAMS("g"), NODE_PARAMS("b"), 0)


            PDFLIB.setfont(PDFLIB.findfont(NODE_PARAMS("font"), "winansi", 0), NODE_PARAMS("fontsize"))
            ' Decorations are switched on only for this show_boxed call and switched off right
            ' after, so they do not carry over to later text.
            If NODE_PARAMS("strikeout") Then PDFLIB.set_parameter("strikeout", "true")
            If NODE_PARAMS("underline") Then PDFLIB.set_parameter("underline", "true")
            If NODE_PARAMS("overline") Then PDFLIB.set_parameter("overline", "true")
            PDFLIB.show_boxed(NODE_PARAMS("text"), _
                                        NODE_PARAMS("current_x"), _
                                        NODE_PARAMS("current_y") - NODE_PARAMS("textheight"), _
                                        NODE_PARAMS("width"), _
                                        NODE_PARAMS("textheight"), _
                                        NODE_PARAMS("textalign"), _
                                        "")
            If NODE_PARAMS("strikeout") Then PDFLIB.set_parameter("strikeout", "false")
            If NODE_PARAMS("underline") Then PDFLIB.set_parameter("underline", "false")
            If NODE_PARAMS("overline") Then PDFLIB.set_parameter("overline", "false")

            Params("current_y") = NODE_PARAMS("current_y") - NODE_PARAMS("textheight")
            Params("current_x") = Params("current_x")
        End If
    End Sub
    Private Sub create_watermark(ByRef Params As Dictionary(Of Object, Object))

        Dim LOCAL_PARAMS As New Dictionary(Of Object, Object)

        ' save/restore bracket the rotation and translation so drawing after the watermark uses
        ' the unrotated coordinate system.
        PDFLIB.save()
        PDFLIB.rotate(50)


        ' The Helvetica size grows from 1 until the watermark is as wide as pageheight minus 4/9
        ' of pagewidth, e.g. 800 - 4*600/9 ≈ 533 units.
        LOCAL_PARAMS("temp") = 1
        While PDFLIB.stringwidth(PDFPARAMS("watermark"), PDFLIB.findfont("Helvetica", "winansi", 0), LOCAL_PARAMS("temp")) < PDFPARAMS("pageheight") - (4 * PDFPARAMS("pagewidth") / 9)
            LOCAL_PARAMS("temp") = LOCAL_PARAMS("temp") + 1
        End While
        ' The start point is moved along the rotated x-axis by the same 4/9 of pagewidth that was
        ' subtracted from the target length.
        PDFLIB.translate(4 * PDFPARAMS("pagewidth") / 9, 0)
        PDFLIB.set_text_pos(0, 0)
        PDFLIB.setfont(PDFLIB.findfont("Helvetica", "winansi", 0), LOCAL_PARAMS("temp"))
        PDFLIB.setcolor("both", "gray", 0.7, 0, 0, 0)
        ' Text rendering mode 1 strokes the glyph outlines without filling them, giving a hollow
        ' light-gray watermark.
        PDFLIB.set_value("textrendering", 1)
        PDFLIB.show(PDFPARAMS("watermark"))
        PDFLIB.restore()

    End Sub
#End Region

End Class
