' Draws the running footer of each PDF page through the shared PDFLIB handle and sets up the
' colour table and bookmark root that the rest of the class reads. The footer uses the page
' geometry in PDFPARAMS and adds one to its page counter. The colour table fills the COLORS list
' by index.
Imports PDFlib_dotnet

Partial Public Class xmlTOpdf

#Region "Create PDF"
    Private Sub create_footer(ByRef Params As Dictionary(Of Object, Object))
        Dim FooterAtts As New Dictionary(Of Object, Object)
        PDFLIB.setcolor("both", "rgb", 0, 0, 0, 0)
        PDFLIB.setfont(PDFLIB.findfont("Helvetica", "winansi", 0), 7)
        ' The label's width sets both where it starts and how far inward the two rules next to it
        ' reach.
        FooterAtts("textwidth") = PDFLIB.stringwidth("PRIVILEGED AND CONFIDENTIAL", PDFLIB.findfont("Helvetica", "winansi", 0), 7)
        PDFLIB.rect(PDFPARAMS("pagemargin"), PDFPARAMS("pagemargin") + 40, (PDFPARAMS("pagewidth") / 2) - (FooterAtts("textwidth") / 2) - PDFPARAMS("pagemargin") - 5, 1)
        PDFLIB.fill()
        PDFLIB.rect((PDFPARAMS("pagewidth") / 2) + (FooterAtts("textwidth") / 2) + 5, PDFPARAMS("pagemargin") + 40, (PDFPARAMS("pagewidth") / 2) - (FooterAtts("textwidth") / 2) - PDFPARAMS("pagemargin") - 5, 1)
        PDFLIB.fill()
        PDFLIB.show_xy("PRIVILEGED AND CONFIDENTIAL", (PDFPARAMS("pagewidth") / 2) - (FooterAtts("textwidth") / 2), PDFPARAMS("pagemargin") + 38)
        PDFLIB.setfont(PDFLIB.findfont("Times-Italic", "winansi", 0), 7)
        FooterAtts("text") = "The information contained in this document is CONFIDENTIAL and is intended only for the use of the individual or entity named above. Such information may also be legally privileged. If the reader of this document is not the intended recipient, you are hereby notified that any dissemination, distribution, or copying of this document is strictly prohibited. If you have received this document in error, please immediately notify us by telephone and/or e-mail and return the original document to us attention: BrasabexReview&Management, 100 Sample Road, Suite A-100, Springfield, ST 00000 via United States Postal Service. Thank you."
        ' Estimates the line count as text width over usable width, rounded by CInt. For example,
        ' 2100 over 500 gives 4.7, which becomes 5, and that number is used as the starting box
        ' height in points.
        FooterAtts("textheight") = CInt(PDFLIB.stringwidth(FooterAtts("text"), PDFLIB.findfont("Times-Italic", "winansi", 0), 7) / (PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2)) + 0.5)
        ' A "blind" pass only measures and returns the count of characters left over. Each 7-point
        ' step adds one line. The bottom edge is derived from the height, so the top of the box
        ' stays at margin+38 and the box grows downward.
        While PDFLIB.show_boxed(FooterAtts("text"), PDFPARAMS("pagemargin"), ((PDFPARAMS("pagemargin") + 31) - FooterAtts("textheight")) + 7, PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2), FooterAtts("textheight"), "justify", "blind") And FooterAtts("textheight") < 70
            FooterAtts("textheight") += 7
        End While
        ' If growing the box ended above 70 points, the height falls back to 8.
        If FooterAtts("textheight") > 70 Then FooterAtts("textheight") = 8
        PDFLIB.show_boxed(FooterAtts("text"), PDFPARAMS("pagemargin"), ((PDFPARAMS("pagemargin") + 31) - FooterAtts("textheight")) + 7, PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2), FooterAtts("textheight"), "justify", "")


        ' The counter rises before it is printed, so the first footer reads 1 and shows no page
        ' number.
        PDFPARAMS("pagecount") += 1
        PDFLIB.setfont(PDFLIB.findfont("Helvetica-Bold", "winansi", 0), 7)
        PDFLIB.show_xy("Copyright " & Year(Now) & " Brasabex.com, llc. All Rights Reserved", PDFPARAMS("pagemargin"), PDFPARAMS("pagemargin") + 42)
        ' Right-aligns the page number by subtracting its measured width from the right margin.
        If PDFPARAMS("pagecount") <> 1 Then PDFLIB.show_xy("Page " & PDFPARAMS("pagecount"), (PDFPARAMS("pagewidth") - PDFPARAMS("pagemargin")) - PDFLIB.stringwidth("Page " & PDFPARAMS("pagecount"), PDFLIB.findfont("Helvetica-Bold", "winansi", 0), 7), PDFPARAMS("pagemargin") + 42)
        ' Draw footer
        PDFLIB.setcolor("fill", "rgb", 0.4, 0.6, 0.6, 0)
        PDFLIB.rect(PDFPARAMS("pagemargin"), PDFPARAMS("pagemargin") + 2, PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2), 4)
        PDFLIB.fill()
        PDFLIB.setcolor("stroke", "rgb", 0, 0, 0, 0)
        ' Strokes the same bar that was just filled, which gives it a black outline.
        PDFLIB.rect(PDFPARAMS("pagemargin"), PDFPARAMS("pagemargin") + 2, PDFPARAMS("pagewidth") - (PDFPARAMS("pagemargin") * 2), 4)
        PDFLIB.stroke()
    End Sub
#End Region

#Region "Quick Create Functions"
    Private Sub create_colors()
        create_color(0, 0.9216, 0.8627, 0.4549, 0.7216, 0.6627, 0.2549)
        create_color(1, 0.7137, 0.702, 0.4471, 0.5137, 0.502, 0.2471)
        create_color(2, 0.902, 0.902, 0.9804, 0.702, 0.702, 0.7804)
        create_color(3, 0.7686, 0.6118, 0.4, 0.5686, 0.4118, 0.2)
        create_color(4, 0.8118, 0.9216, 0.8863, 0.6118, 0.7216, 0.6863)
        create_color(5, 1, 0.8039, 0.6078, 0.8, 0.6039, 0.4078)
        create_color(6, 1, 0.8941, 0.8824, 0.8, 0.6941, 0.6824)
        create_color(7, 0.8235, 0.7059, 0.549, 0.6235, 0.5059, 0.349)
    End Sub
    Private Sub create_color(ByRef Index As Integer, ByRef r As Double, ByRef g As Double, ByRef b As Double, ByRef rr As Double, ByRef gg As Double, ByRef bb As Double)
        ' Insert shifts later entries up, so calling these in ascending order 0 to 7 appends each
        ' one.
        COLORS.Insert(Index, New Dictionary(Of Object, Object))
        COLORS(Index)("r") = r
        COLORS(Index)("g") = g
        COLORS(Index)("b") = b
        ' In every call above, the second triple is 0.2 lower per channel than the first.
        COLORS(Index)("rr") = rr
        COLORS(Index)("gg") = gg
        COLORS(Index)("bb") = bb
    End Sub
    Private Sub create_root()
        PDFBOOKMARKS("ROOT") = 0
    End Sub
    ''' <summary>
    ''' The parameters are untyped, so the division is late-bound. Note the argument order:
    ''' SafeDivide(4, 10) returns 2.5, and a zero first argument gives 0.
    ''' </summary>
    Private Function SafeDivide(ByRef denominator, ByRef numerator)
        If denominator = 0 Then Return 0
        Return (numerator / denominator)
    End Function

#End Region

End Class
