' Draws the letterhead at the top of a PDF page through PDFLIB, then the address block just below
' it, taking page size, margin and header texts from PDFPARAMS. Y values are built down from
' pageheight, so y rises toward the page top. Both methods share the Params dictionary as a layout
' cursor: create_header sets "current_y" to the bottom edge of its banner, and create_address
' places its lines from that value and then lowers it by 14. So create_header has to run before
' create_address.
Partial Public Class xmlTOpdf

    Private Sub create_header(ByRef Params As Dictionary(Of Object, Object))


        ' A 4-point bar sits on the top margin line, filled and then outlined. The rect is given a
        ' second time because fill uses up the current path, so the outline needs the path built
        ' again.
        PDFLIB.setcolor("fill", "rgb", 0.4, 0.6, 0.6, 0)
        PDFLIB.rect(PDFPARAMS("pagemargin"), PDFPARAMS("pageheight") - PDFPARAMS("pagemargin"), PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2), 4)
        PDFLIB.fill()
        PDFLIB.setcolor("stroke", "rgb", 0, 0, 0, 0)
        PDFLIB.rect(PDFPARAMS("pagemargin"), PDFPARAMS("pageheight") - PDFPARAMS("pagemargin"), PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2), 4)
        PDFLIB.stroke()
        ' The panel's lower-left corner is 24 below the margin line and it is 22 high. With
        ' pageheight 792 and pagemargin 36, the bar spans y 756 to 760 and the panel spans 732 to
        ' 754, which leaves a 2-point gap.
        PDFLIB.setcolor("fill", "rgb", 1, 1, 0.9333, 0)
        PDFLIB.rect(PDFPARAMS("pagemargin"), PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 24), PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2), 22)
        PDFLIB.fill()
        PDFLIB.setcolor("stroke", "rgb", 0, 0, 0, 0)
        PDFLIB.rect(PDFPARAMS("pagemargin"), PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 24), PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2), 22)
        PDFLIB.stroke()
        ' "both" sets the fill and stroke colours together. Three filled polygons then form a mark
        ' inside the panel. Each point is offset from pagemargin+3 across and from 4 below the
        ' margin line down, within a 16 by 16 area.
        PDFLIB.setcolor("both", "rgb", 0.8784, 0.6314, 0.2196, 0)
        PDFLIB.moveto(PDFPARAMS("pagemargin") + 3 + 8, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 1)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 2, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 5)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 4, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 7)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 3, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 8)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 1, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 6)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 1, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 11)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 8, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 6)
        PDFLIB.fill()
        PDFLIB.moveto(PDFPARAMS("pagemargin") + 3 + 9, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 1)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 9, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 6)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 11, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 7)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 10, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 8)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 9, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 7)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 2, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 12)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 8, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 16)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 8, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 11)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 6, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 10)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 7, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 9)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 8, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 10)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 15, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 5)
        PDFLIB.fill()
        PDFLIB.moveto(PDFPARAMS("pagemargin") + 3 + 9, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 16)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 15, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 12)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 13, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 10)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 14, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 9)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 16, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 11)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 16, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 6)
        PDFLIB.lineto(PDFPARAMS("pagemargin") + 3 + 9, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 4) - 11)
        PDFLIB.fill()
        PDFLIB.setcolor("both", "rgb", 0, 0, 0, 0)
        ' The title starts at pagemargin+22, which is the mark's widest x offset of 16 plus 3
        ' points of padding. Its baseline is 18 below the margin line, inside the panel.
        PDFLIB.setfont(PDFLIB.findfont("Helvetica-Bold", "winansi", 0), 14)
        PDFLIB.show_xy("Legalbill", PDFPARAMS("pagemargin") + 3 + 16 + 3, PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 18))
        PDFLIB.setfont(PDFLIB.findfont("Helvetica-Bold", "winansi", 0), 12)
        ' The reference is right-aligned: its x is the right margin, less 3, less the text's
        ' width. The font and size passed to stringwidth must match setfont, or the alignment
        ' drifts.
        PDFLIB.show_xy(PDFPARAMS("reference"), PDFPARAMS("pagewidth") - PDFPARAMS("pagemargin") - 3 - PDFLIB.stringwidth(PDFPARAMS("reference"), PDFLIB.findfont("Helvetica-Bold", "winansi", 0), 12), PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 18))

        ' Leaves the cursor at the panel's bottom edge, 732 in the example above, for
        ' create_address to start from.
        Params("current_y") = PDFPARAMS("pageheight") - (PDFPARAMS("pagemargin") + 24)
        Params("current_x") = 0


    End Sub
    Private Sub create_address(ByRef Params As Dictionary(Of Object, Object))
        PDFLIB.setcolor("both", "rgb", 0, 0, 0, 0)
        PDFLIB.setfont(PDFLIB.findfont("Times-Italic", "winansi", 0), 8)
        ' The baseline is 8 below the cursor. continue_text places the phone line on the next line
        ' down, at the same left x.
        PDFLIB.show_xy("100 Sample Road, Springfield, ST 00000", PDFPARAMS("pagemargin"), Params("current_y") - 8)
        PDFLIB.continue_text("Phone: 555.010.0100, Fax: 555.010.0199")
        ' The stamp ends exactly on the right margin, with no 3-point inset as the reference has.
        ' The seal follows on the next line but starts at the stamp's left x, so it is not
        ' right-aligned.
        PDFLIB.show_xy(PDFPARAMS("stamp"), PDFPARAMS("pagewidth") - PDFPARAMS("pagemargin") - PDFLIB.stringwidth(PDFPARAMS("stamp"), PDFLIB.findfont("Times-Italic", "winansi", 0), 8), Params("current_y") - 8)
        PDFLIB.continue_text(PDFPARAMS("seal"))
        ' Advances the cursor 14 points for whatever is drawn next.
        Params("current_y") = Params("current_y") - 14
        Params("current_x") = 0
    End Sub

End Class
