' Lays out and draws heading bars, vertical breaks and PDF bookmarks from XML nodes on a shared
' layout cursor. Each routine reads attributes from Node, fills defaults into its own NODEPARAMS
' dictionary, and uses Params' current_x/current_y as the cursor it reads and advances. The DRAW
' flag separates a measuring pass from a drawing pass: headings move the cursor without drawing
' when it is False, breaks move it in both passes, and bookmarks act only when it is True.
' Bookmark handles are kept in PDFBOOKMARKS, so a parent bookmark must be created before any child
' that names it.
Partial Public Class xmlTOpdf

#Region "FUNCTIONS"

    Private Sub create_bookmark(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)

        Dim NODEPARAMS As New Dictionary(Of Object, Object)
        ' A node without a reference is stored under "DEFAULT", so each such bookmark replaces the
        ' handle the previous one stored there.
        If IsNull(Node.getAttribute("reference")) Then NODEPARAMS.Item("reference") = "DEFAULT" Else NODEPARAMS.Item("reference") = Node.getAttribute("reference")
        ' The parent name is the reference key of an earlier bookmark whose handle is looked up in
        ' PDFBOOKMARKS.
        If IsNull(Node.getAttribute("parent")) Then NODEPARAMS.Item("parent") = "ROOT" Else NODEPARAMS.Item("parent") = Node.getAttribute("parent")
        NODEPARAMS.Item("text") = Node.InnerText


        ' The new handle is stored under this node's reference so that later bookmarks can name it
        ' as their parent.
        If DRAW Then PDFBOOKMARKS.Item(NODEPARAMS.Item("reference")) = PDFLIB.add_bookmark(NODEPARAMS.Item("text"), PDFBOOKMARKS.Item(NODEPARAMS.Item("parent")), 1)


    End Sub
    Private Sub create_break(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
        ' Runs in both passes; the cursor moves down by the numeric height attribute, or by 10
        ' when it is absent or not numeric.
        If Not IsNumeric(Node.getAttribute("height")) Then Params.Item("current_y") = Params.Item("current_y") - 10 Else Params.Item("current_y") = Params.Item("current_y") - Node.getAttribute("height")

    End Sub
    Private Sub create_heading(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
        Dim NODEPARAMS As New Dictionary(Of Object, Object)


        ' pwidth is a percentage of the width inside both margins, e.g. pagewidth 595, margin 30,
        ' pwidth 50 gives CInt(535 * 50 / 100) = 268.
        If Not IsNumeric(Node.getAttribute("pwidth")) Then NODEPARAMS.Item("width") = Params.Item("pagewidth") - (Params.Item("pagemargin") * 2) Else NODEPARAMS.Item("width") = CInt(((Params.Item("pagewidth") - (Params.Item("pagemargin") * 2)) * Node.getAttribute("pwidth")) / 100)

        ' newpage is subtracted from the cursor only in the measuring pass below.
        If Not IsNumeric(Node.getAttribute("newpage")) Then NODEPARAMS.Item("newpage") = 0 Else NODEPARAMS.Item("newpage") = Node.getAttribute("newpage")
        If Not IsNumeric(Node.getAttribute("fontsize")) Then NODEPARAMS.Item("fontsize") = 8 Else NODEPARAMS.Item("fontsize") = Node.getAttribute("fontsize")
        ' rr/gg/bb colour the filled bar, while r/g/b colour the text.
        If Not IsNumeric(Node.getAttribute("rr")) Then NODEPARAMS.Item("rr") = 1 Else NODEPARAMS.Item("rr") = Node.getAttribute("rr")
        If Not IsNumeric(Node.getAttribute("gg")) Then NODEPARAMS.Item("gg") = 1 Else NODEPARAMS.Item("gg") = Node.getAttribute("gg")
        If Not IsNumeric(Node.getAttribute("bb")) Then NODEPARAMS.Item("bb") = 0.9333 Else NODEPARAMS.Item("bb") = Node.getAttribute("bb")
        If Not IsNumeric(Node.getAttribute("r")) Then NODEPARAMS.Item("r") = 0 Else NODEPARAMS.Item("r") = Node.getAttribute("r")
        If Not IsNumeric(Node.getAttribute("g")) Then NODEPARAMS.Item("g") = 0 Else NODEPARAMS.Item("g") = Node.getAttribute("g")
        If Not IsNumeric(Node.getAttribute("b")) Then NODEPARAMS.Item("b") = 0 Else NODEPARAMS.Item("b") = Node.getAttribute("b")

        If IsNull(Node.getAttribute("font")) Then NODEPARAMS.Item("font") = "Helvetica-Bold" Else NODEPARAMS.Item("font") = Node.getAttribute("font")

        If IsNull(Node.getAttribute("textalign")) Then NODEPARAMS.Item("textalign") = "center" Else NODEPARAMS.Item("textalign") = Node.getAttribute("textalign")
        ' With the 268-wide example and current_x 0, RIGHT gives 595 - 30 - 268 = 297, ending at
        ' the right margin; CENTER gives 297.5 - 134 = 163.5; anything else starts at the left
        ' margin.
        Select Case UCase(Node.getAttribute("align"))
            Case "RIGHT"
                NODEPARAMS.Item("current_x") = Params.Item("current_x") + Params.Item("pagewidth") - Params.Item("pagemargin") - NODEPARAMS.Item("width")
            Case "CENTER"
                NODEPARAMS.Item("current_x") = Params.Item("current_x") + (Params.Item("pagewidth") / 2) - (NODEPARAMS.Item("width") / 2)
            Case Else
                NODEPARAMS.Item("current_x") = Params.Item("current_x") + Params.Item("pagemargin")

        End Select

        'Check if line fits on page
        If NODEPARAMS.Item("fontsize") + (NODEPARAMS.Item("fontsize") / 2) > PDFPARAMS.Item("pageheight") - (7 * PDFPARAMS.Item("pagemargin")) Then

        Else
            ' The measuring pass only reserves the bar height, 1.5 times the font size (12 for
            ' size 8), plus newpage.
            If Not DRAW Then

                Params.Item("current_y") = Params.Item("current_y") - NODEPARAMS.Item("fontsize") - (NODEPARAMS.Item("fontsize") / 2) - NODEPARAMS.Item("newpage")

            Else

                NODEPARAMS.Item("text") = Node.InnerText

                ' The bar's bottom edge sits one bar height below the cursor.
                NODEPARAMS.Item("current_y") = Params.Item("current_y") - NODEPARAMS.Item("fontsize") - (NODEPARAMS.Item("fontsize") / 2)

                ' This replacement affects the bar height, font and text drawn below, but not the
                ' current_y already computed above.
                If NODEPARAMS.Item("fontsize") = 0 Then NODEPARAMS.Item("fontsize") = 8


                ' The same rectangle is filled first and then outlined in black, so the outline
                ' stays on top of the fill.
                PDFLIB.setcolor("fill", "rgb", NODEPARAMS.Item("rr"), NODEPARAMS.Item("gg"), NODEPARAMS.Item("bb"), 0)
                PDFLIB.rect(NODEPARAMS.Item("current_x"), NODEPARAMS.Item("current_y"), NODEPARAMS.Item("width"), NODEPARAMS.Item("fontsize") + (NODEPARAMS.Item("fontsize") / 2))
                PDFLIB.fill()

                PDFLIB.setcolor("stroke", "rgb", 0, 0, 0, 0)
                PDFLIB.rect(NODEPARAMS.Item("current_x"), NODEPARAMS.Item("current_y"), NODEPARAMS.Item("width"), NODEPARAMS.Item("fontsize") + (NODEPARAMS.Item("fontsize") / 2))
                PDFLIB.stroke()

                'TEXT

                PDFLIB.setcolor("both", "rgb", NODEPARAMS.Item("r"), NODEPARAMS.Item("g"), NODEPARAMS.Item("b"), 0)
                ' The font is looked up by name with winansi encoding.
                PDFLIB.setfont(PDFLIB.findfont(NODEPARAMS.Item("font"), "winansi", 0), NODEPARAMS.Item("fontsize"))

                Select Case UCase(NODEPARAMS.Item("textalign"))
                    Case "RIGHT"
                        ' The box is 4 narrower, leaving a 4-point gap at the right edge; text
                        ' baseline is half a font size minus 1 above the bar bottom, e.g. 3 for
                        ' size 8.
                        PDFLIB.show_boxed(NODEPARAMS.Item("text"), NODEPARAMS.Item("current_x"), NODEPARAMS.Item("current_y") + (NODEPARAMS.Item("fontsize") / 2) - 1, NODEPARAMS.Item("width") - 4, NODEPARAMS.Item("fontsize"), NODEPARAMS.Item("textalign"), "")
                    Case "LEFT"
                        ' LEFT shifts the box 4 to the right and narrows it by 4, giving a 4-point
                        ' left indent.
                        PDFLIB.show_boxed(NODEPARAMS.Item("text"), NODEPARAMS.Item("current_x") + 4, NODEPARAMS.Item("current_y") + (NODEPARAMS.Item("fontsize") / 2) - 1, NODEPARAMS.Item("width") - 4, NODEPARAMS.Item("fontsize"), NODEPARAMS.Item("textalign"), "")
                    Case Else
                        PDFLIB.show_boxed(NODEPARAMS.Item("text"), NODEPARAMS.Item("current_x"), NODEPARAMS.Item("current_y") + (NODEPARAMS.Item("fontsize") / 2) - 1, NODEPARAMS.Item("width"), NODEPARAMS.Item("fontsize"), NODEPARAMS.Item("textalign"), "")
                End Select

                ' Leaves the cursor at the bar's bottom edge for the next element.
                Params.Item("current_y") = NODEPARAMS.Item("current_y")
                Params.Item("current_x") = Params.Item("current_x")

            End If
        End If

    End Sub

#End Region

End Class
