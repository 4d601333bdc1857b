Imports System.Text
Imports System.Xml
Imports PDFlib_dotnet

Partial Public Class xmlTOpdf

    Private PDFLIB As PDFlib_dotnet.PDFlib
    Private PDFXML As String
    Private PDFDATA

    Private COLORS As ArrayList
    Private PDFPARAMS As Dictionary(Of Object, Object)
    Private PDFBOOKMARKS As Dictionary(Of Object, Object)

    Private mPdfLibLicense As String

    Public Sub New(ByVal pdfLibLicense As String)
        mPdfLibLicense = pdfLibLicense
    End Sub

    ''' <summary>
    ''' Holds Nothing until CreateReport has finished and read the PDFlib buffer.
    ''' </summary>
    Public Function GetPDFData()
        Return Me.PDFDATA
    End Function

    Public Function GetPDFXML() As String
        Return Me.PDFXML
    End Function

    ''' <summary>
    ''' Builds the whole PDF in memory from strXML and keeps the result for GetPDFData. Every call
    ''' starts from a fresh PDFlib object, color list, parameters and bookmarks, so no state carries
    ''' over between reports.
    ''' </summary>
    Public Function CreateReport(ByRef strXML As String, Optional ByRef ProgBar As Object = Nothing)
        Me.PDFLIB = New PDFlib_dotnet.PDFlib
        Me.COLORS = New ArrayList
        Me.PDFPARAMS = New Dictionary(Of Object, Object)
        Me.PDFBOOKMARKS = New Dictionary(Of Object, Object)
        Dim Node
        Dim PDFDEFAULTS As New Dictionary(Of Object, Object)
        Dim XMLDOC As New XmlDocument
        Dim opt As String

        ' set the PDF Content
        Me.PDFXML = strXML

        ' create colors based on the Reports Root Attribues
        Call create_colors()

        ' generate the root nodes for the document
        Call create_root()

        ' load Document
        ' this is the source XML document to be processed
        ' XML that does not load gives a report that states the error.
        Try
            XMLDOC.LoadXml(Me.PDFXML)
        Catch ex As XmlException
            Me.PDFXML = create_error(ex.Message)
            XMLDOC.LoadXml(Me.PDFXML)
        End Try

        ' get required attributes
        ' this is used to identify the PDF
        If IsNull(XMLDOC.DocumentElement.GetAttribute("reference")) Then
            Me.PDFPARAMS("reference") = ""
        Else
            Me.PDFPARAMS("reference") = XMLDOC.DocumentElement.GetAttribute("reference")

        End If
        ' if a stamp is requested set it
        If IsNull(XMLDOC.DocumentElement.GetAttribute("stamp")) Then
            Me.PDFPARAMS("stamp") = ""
        Else
            Me.PDFPARAMS("stamp") = XMLDOC.DocumentElement.GetAttribute("stamp")
        End If
        ' if a seal is requested set it
        If IsNull(XMLDOC.DocumentElement.GetAttribute("seal")) Then
            Me.PDFPARAMS("seal") = ""
        Else
            Me.PDFPARAMS("seal") = XMLDOC.DocumentElement.GetAttribute("seal")
        End If
        ' if a watermark is requested set it
        If IsNull(XMLDOC.DocumentElement.GetAttribute("watermark")) Then
            Me.PDFPARAMS("watermark") = ""
        Else
            Me.PDFPARAMS("watermark") = XMLDOC.DocumentElement.GetAttribute("watermark")
        End If

        ' set pdf NON XML params
        Me.PDFPARAMS("header") = True
        Me.PDFPARAMS("address") = True
        Me.PDFPARAMS("footer") = True

        ' set the PDF doucment margin and Screen Size, use a default if these attributes arent suppled
        If Not IsNumeric(XMLDOC.DocumentElement.GetAttribute("pagemargin")) Then
            PDFDEFAULTS("pagemargin") = 25
        Else
            PDFDEFAULTS("pagemargin") = XMLDOC.DocumentElement.GetAttribute("pagemargin")
        End If
        If Not IsNumeric(XMLDOC.DocumentElement.GetAttribute("pageheight")) Then
            PDFDEFAULTS("pageheight") = 792
        Else
            PDFDEFAULTS("pageheight") = XMLDOC.DocumentElement.GetAttribute("pageheight")
        End If
        If Not IsNumeric(XMLDOC.DocumentElement.GetAttribute("pagewidth")) Then
            PDFDEFAULTS("pagewidth") = 612
        Else
            PDFDEFAULTS("pagewidth") = XMLDOC.DocumentElement.GetAttribute("pagewidth")
        End If

        ' Set Page Size for PDF
        ' use a stadrad PDF size
        opt = UCase(XMLDOC.DocumentElement.GetAttribute("pagesize"))
        ' Sizes are in PDF points (1/72 inch). A known pagesize overrides pagewidth and
        ' pageheight. An unknown name keeps them.
        If opt = "A0" Then
            PDFDEFAULTS("pagewidth") = 2380
            PDFDEFAULTS("pageheight") = 3368
        ElseIf opt = "A1" Then
            PDFDEFAULTS("pagewidth") = 1684
            PDFDEFAULTS("pageheight") = 2380
        ElseIf opt = "A2" Then
            PDFDEFAULTS("pagewidth") = 1190
            PDFDEFAULTS("pageheight") = 1684
        ElseIf opt = "A3" Then
            PDFDEFAULTS("pagewidth") = 842
            PDFDEFAULTS("pageheight") = 1190
        ElseIf opt = "A4" Then
            PDFDEFAULTS("pagewidth") = 595
            PDFDEFAULTS("pageheight") = 842
        ElseIf opt = "A5" Then
            PDFDEFAULTS("pagewidth") = 421
            PDFDEFAULTS("pageheight") = 595
        ElseIf opt = "B5" Then
            PDFDEFAULTS("pagewidth") = 501
            PDFDEFAULTS("pageheight") = 709
        ElseIf opt = "LETTER" Then
            PDFDEFAULTS("pagewidth") = 612
            PDFDEFAULTS("pageheight") = 792
        ElseIf opt = "LEGAL" Then
            PDFDEFAULTS("pagewidth") = 612
            PDFDEFAULTS("pageheight") = 1008
        ElseIf opt = "LEDGER" Then
            PDFDEFAULTS("pagewidth") = 792
            PDFDEFAULTS("pageheight") = 1224
        End If

        ' Set Page Layout
        ' default is portrait
        opt = UCase(XMLDOC.DocumentElement.GetAttribute("layout"))
        If opt = "LANDSCAPE" Then
            ' Swaps width and height through the "temp" slot. That slot is reused later to save
            ' the y position, so its value here does not last.
            PDFDEFAULTS("temp") = PDFDEFAULTS("pagewidth")
            PDFDEFAULTS("pagewidth") = PDFDEFAULTS("pageheight")
            PDFDEFAULTS("pageheight") = PDFDEFAULTS("temp")
        End If
        ' the following params act as defaults for the PDF
        PDFDEFAULTS("font") = "Helvetica"
        PDFDEFAULTS("fontsize") = 8
        PDFDEFAULTS("textalign") = "left"
        PDFDEFAULTS("trim") = 0
        ' PDF coordinates start at the bottom left, so layout starts at the page top and current_y
        ' decreases as content is added.
        PDFDEFAULTS("current_y") = PDFDEFAULTS("pageheight")
        PDFDEFAULTS("current_x") = 0

        Me.PDFPARAMS("pagecount") = 0
        ' make global params
        Me.PDFPARAMS("pagewidth") = PDFDEFAULTS("pagewidth")
        Me.PDFPARAMS("pageheight") = PDFDEFAULTS("pageheight")
        Me.PDFPARAMS("pagemargin") = PDFDEFAULTS("pagemargin")

        'Create Blank PDF
        Call Me.PDFLIB.set_parameter("serial", mPdfLibLicense)

        ' An empty file name makes PDFlib write to memory, which is read back from buffer after
        ' close.
        Call Me.PDFLIB.open_file("")
        Call Me.PDFLIB.set_info("Creator", "Optimism")
        Call Me.PDFLIB.set_info("Author", "Contoso.example")
        Call Me.PDFLIB.set_info("Title", "Contoso.example Report")

        ' generate required header,footer etc ,requires reference to params
        Call Me.create_page(PDFDEFAULTS)

        'NUMBER OF CHILDREN UNDER ROOT NODE, USE FOR PROGGY BAR
        Me.PDFPARAMS("nodecount") = 0
        ' Counts only element nodes, matching the single progress step per element
        ' below, so Position ends at Max.
        For Each Node In XMLDOC.DocumentElement.ChildNodes
            If Node.NodeType = XmlNodeType.Element Then
                Me.PDFPARAMS("nodecount") += 1
            End If
        Next
        ' ProgBar is late bound and must expose Min, Max and Position.
        If Not ProgBar Is Nothing Then
            ProgBar.Min = 0
            ProgBar.Max = Me.PDFPARAMS("nodecount")
            ProgBar.Position = ProgBar.Min
        End If

        For Each Node In XMLDOC.DocumentElement.ChildNodes
            ' if node type is not "Element Node"skip record, the only XML Nodes parsed are <element> <element>
            If Node.NodeType = XmlNodeType.Element Then

                Select Case UCase(Node.Name)
                    Case "TABLE"

                        ' DRAW TABLE
                        Call Me.parse_node(Node, PDFDEFAULTS, True)

                    Case Else

                        ' set temporary y for x_reset params
                        PDFDEFAULTS("temp") = PDFDEFAULTS("current_y")

                        ' CREATE AND GET TEXT HEIGHT
                        Call Me.parse_node(Node, PDFDEFAULTS, False)

                        ' PAGE RESET
                        ' IF CURRENT COORDINATE IS BELOW THE PAGE MARGIN PLUS 75 THEN CREATE A NEW PAGE
                        ' RESET COORDINATE TO PAGE HEIGHT LESS MARGIN
                        If PDFDEFAULTS("current_y") < (Me.PDFPARAMS("pagemargin") + 75) Then
                            Call Me.PDFLIB.end_page()
                            Call Me.create_page(PDFDEFAULTS)
                            Call Me.parse_node(Node, PDFDEFAULTS, True)

                        Else
                            ' RESET COORDINATE TO THE SAVED POSITION AND DRAW
                            PDFDEFAULTS("current_y") = PDFDEFAULTS("temp")
                            Call Me.parse_node(Node, PDFDEFAULTS, True)

                        End If

                End Select

                If Not ProgBar Is Nothing Then ProgBar.Position = ProgBar.Position + 1

            End If


        Next
        XMLDOC = Nothing
        ' Closes the last page opened by create_page. PDFlib needs every begin_page matched by
        ' end_page before close.
        Call Me.PDFLIB.end_page()
        ' create PDF
        Call Me.PDFLIB.close()
        ' store the PDF as a string in a global value
        Me.PDFDATA = Me.PDFLIB.buffer
        ' discard the Library
        Me.PDFLIB = Nothing
    End Function

    Private Function IsNull(ByVal x As Object) As Boolean
        ' Treats Nothing and an empty string alike.
        Return x Is Nothing OrElse x.ToString() = ""
    End Function

    Private Function create_error(ByRef strError As String)
        ' Replaces "&" before "<" and ">", so the entities added after it are not escaped a second
        ' time.
        strError = Replace(strError, """", "|")
        strError = Replace(strError, "&", "&amp;")
        strError = Replace(strError, "<", "&lt;")
        strError = Replace(strError, ">", "&gt;")
        Dim e As New System.Text.StringBuilder
        e.Append("<?xml version=""1.0""?>")
        e.Append("<report>")
        e.Append("<text>")
        e.Append(strError)
        e.Append("</text>")
        e.Append("</report>")

        Return e.ToString()

    End Function

    Private Sub parse_node(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
        ' Element names that match no case are ignored and draw nothing.
        Select Case UCase(Node.Name)
            Case "BARCHART"
                Call Me.create_barchart(Node, Params, DRAW)

            Case "BOOKMARK"
                Call Me.create_bookmark(Node, Params, DRAW)

            Case "BR"
                Call Me.create_break(Node, Params, DRAW)

            Case "HEADING"
                Call Me.create_heading(Node, Params, DRAW)

            Case "IMAGE"
                Call Me.create_image(Node, Params, DRAW)

            Case "LINE"
                Call Me.create_line(Node, Params, DRAW)

            Case "LINECHART"
                Call Me.create_linechart(Node, Params, DRAW)

            Case "PAGEBREAK"
                Call Me.create_pagebreak(Node, Params, DRAW)

            Case "PIECHART"
                Call Me.create_piechart(Node, Params, DRAW)

            Case "TABLE"
                Call Me.create_table(Node, Params, DRAW)

            Case "TEXT"
                Call Me.create_text(Node, Params, DRAW)

        End Select
    End Sub

    ' create page , default function
    Private Sub create_page(ByRef Params As Dictionary(Of Object, Object))

        ' Restores page values from the global parameters on each new page.
        Params("pagewidth") = Me.PDFPARAMS("pagewidth")
        Params("pageheight") = Me.PDFPARAMS("pageheight")
        Params("pagemargin") = Me.PDFPARAMS("pagemargin")
        Params("current_y") = Me.PDFPARAMS("pageheight")

        ' CREATE NEW PAGE
        Call Me.PDFLIB.begin_page(Me.PDFPARAMS("pagewidth"), Me.PDFPARAMS("pageheight"))

        ' RESET PDFLIB METHODS FOR CURRENT PAGE
        If Me.PDFPARAMS("watermark") <> "" Then
            Call Me.create_watermark(Params)
        End If

        If Me.PDFPARAMS("header") Then
            Call Me.create_header(Params)
        End If
        If Me.PDFPARAMS("address") Then
            Call Me.create_address(Params)
        End If
        If Me.PDFPARAMS("footer") Then
            Call Me.create_footer(Params)
        End If

        ' RESET PARAMS FOR CURRENT PAGE
        ' if header was generated then set next y offset
        If Me.PDFPARAMS("header") Then
            ' The header and the address each reserve 15 points at the top. On a 792 point page,
            ' content then starts at y = 762. The footer reserves nothing here; bottom space comes
            ' from the margin + 75 check.
            Params("current_y") = Params("current_y") - 15
        End If
        ' if address was generated then set next y offset
        If Me.PDFPARAMS("address") Then
            Params("current_y") = Params("current_y") - 15
        End If

        Params("current_x") = 0

    End Sub

End Class
