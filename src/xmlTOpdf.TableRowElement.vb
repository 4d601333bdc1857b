' Lays out a table row and its cells in the PDF through PDFlib. create_tablerow builds row
' settings that fall back to the caller's Params and counts the TD children. It then passes each
' TD to create_tableelement, and all cells share one ROW_PARAMS dictionary. Each cell parses its
' child elements through parse_node as a small page. The row then moves the caller's current_y
' below its lowest cell.
Imports System
Imports System.Xml.XPath
Imports System.Collections.Generic
Imports PDFlib_dotnet

Partial Public Class xmlTOpdf

    Private Sub create_tablerow(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
        Dim ROW_PARAMS As New Dictionary(Of Object, Object)
        ' A numeric attribute overrides the inherited value, and a missing or non-numeric one
        ' keeps the parent's, so settings pass from the caller down to row and cell.
        If Not IsNumeric(Node.getAttribute("fontsize")) Then
            ROW_PARAMS("fontsize") = Params("fontsize")
        Else
            ROW_PARAMS("fontsize") = Node.getAttribute("fontsize")
        End If
        If Not IsNumeric(Node.getAttribute("cellspacing")) Then
            ROW_PARAMS("cellspacing") = Params("cellspacing")
        Else
            ROW_PARAMS("cellspacing") = Node.getAttribute("cellspacing")
        End If
        If Not IsNumeric(Node.getAttribute("cellpadding")) Then
            ROW_PARAMS("cellpadding") = Params("cellpadding")
        Else
            ROW_PARAMS("cellpadding") = Node.getAttribute("cellpadding")
        End If
        If Not IsNumeric(Node.getAttribute("trim")) Then
            ROW_PARAMS("trim") = Params("trim")
        Else
            ROW_PARAMS("trim") = Node.getAttribute("trim")
        End If
        If Me.IsNull(Node.getAttribute("font")) Then
            ROW_PARAMS("font") = Params("font")
        Else
            ROW_PARAMS("font") = Node.getAttribute("font")
        End If
        If Me.IsNull(Node.getAttribute("textalign")) Then
            ROW_PARAMS("textalign") = Params("textalign")
        Else
            ROW_PARAMS("textalign") = Node.getAttribute("textalign")
        End If
        ' AndAlso keeps an empty attribute away from the Boolean conversion.
        If Node.getAttribute("strikeout") <> "" AndAlso Node.getAttribute("strikeout") Then
            ROW_PARAMS("strikeout") = True
        Else
            ROW_PARAMS("strikeout") = False
        End If
        ROW_PARAMS("current_y") = Params("current_y")
        ROW_PARAMS("current_x") = Params("current_x")
        ROW_PARAMS("width") = Params("width")
        ' y falls as content moves down the page, so the row's bottom is the smallest current_y
        ' any cell leaves. A row with no cells keeps its top.
        ROW_PARAMS("lowest_y") = Params("current_y")
        ROW_PARAMS("columncount") = 0
        ' Cells are counted before any is laid out because create_tableelement reads columncount
        ' for cells without pwidth.
        For Each Child In Node.childNodes
            If Child.NodeType = XmlNodeType.Element Then
                Select Case UCase(Child.Name)
                    Case "TD"
                        ROW_PARAMS("columncount") = ROW_PARAMS("columncount") + 1
                End Select
            End If
        Next
        For Each Child In Node.childNodes
            If Child.NodeType = XmlNodeType.Element Then
                Select Case UCase(Child.Name)
                    Case "TD"

                        ' Each cell restarts at the row top, while current_x stays where the
                        ' previous cell left it, so the cells sit side by side.
                        ROW_PARAMS("current_y") = Params("current_y")
                        Me.create_tableelement(Child, ROW_PARAMS, DRAW)
                        If ROW_PARAMS("current_y") < ROW_PARAMS("lowest_y") Then
                            ROW_PARAMS("lowest_y") = ROW_PARAMS("current_y")
                        End If
                End Select
            End If
        Next
        If ROW_PARAMS("strikeout") Then 'draw rule
            PDFLIB.setcolor("fill", "rgb", 0.6, 0, 0, 0)
            ' The 1-unit bar sits halfway down the row: a top of 700 and lowest_y 640 put it at y
            ' 669, across the full row width.
            PDFLIB.rect(Params("current_x"), Params("current_y") - ((Params("current_y") - ROW_PARAMS("lowest_y")) / 2) - 1, ROW_PARAMS("width"), 1)
            PDFLIB.fill()
        End If
        ' With lowest_y 640 and cellspacing 4, the next row starts at 636.
        Params("current_y") = ROW_PARAMS("lowest_y") - ROW_PARAMS("cellspacing")
        Params("current_x") = Params("current_x")
    End Sub

    Private Sub create_tableelement(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
        Dim ELEMENT_PARAMS As New Dictionary(Of Object, Object)
        If Not IsNumeric(Node.getAttribute("pwidth")) Then
            ELEMENT_PARAMS("pagewidth") = Me.SafeDivide(Params("columncount"), CInt(Params("width")))
        Else
            ' pwidth is a percentage of the row width: width 500 and pwidth 20 give 100.
            ELEMENT_PARAMS("pagewidth") = CInt((Params("width") * Node.getAttribute("pwidth")) / 100)
        End If
        If Not IsNumeric(Node.getAttribute("fontsize")) Then
            ELEMENT_PARAMS("fontsize") = Params("fontsize")
        Else
            ELEMENT_PARAMS("fontsize") = Node.getAttribute("fontsize")
        End If
        If Not IsNumeric(Node.getAttribute("cellpadding")) Then
            ELEMENT_PARAMS("cellpadding") = Params("cellpadding")
        Else
            ELEMENT_PARAMS("cellpadding") = Node.getAttribute("cellpadding")
        End If
        If Not IsNumeric(Node.getAttribute("trim")) Then
            ELEMENT_PARAMS("trim") = Params("trim")
        Else
            ELEMENT_PARAMS("trim") = Node.getAttribute("trim")
        End If
        If Me.IsNull(Node.getAttribute("font")) Then
            ELEMENT_PARAMS("font") = Params("font")
        Else
            ELEMENT_PARAMS("font") = Node.getAttribute("font")
        End If
        If Me.IsNull(Node.getAttribute("textalign")) Then
            ELEMENT_PARAMS("textalign") = Params("textalign")
        Else
            ELEMENT_PARAMS("textalign") = Node.getAttribute("textalign")
        End If
        ' The cellpadding becomes the margin that child parsers keep inside the cell.
        ELEMENT_PARAMS("pagemargin") = ELEMENT_PARAMS("cellpadding")

        ELEMENT_PARAMS("pageheight") = PDFPARAMS("pageheight")
        ELEMENT_PARAMS("current_y") = Params("current_y")
        ELEMENT_PARAMS("current_x") = Params("current_x")
        For Each Child In Node.childNodes
            If Child.NodeType = XmlNodeType.Element Then
                Me.parse_node(Child, ELEMENT_PARAMS, DRAW)
            End If
        Next
        Params("current_y") = ELEMENT_PARAMS("current_y")
        ' The x that the children leave, plus the cell width, becomes the next cell's starting x.
        Params("current_x") = ELEMENT_PARAMS("current_x") + ELEMENT_PARAMS("pagewidth")
    End Sub

End Class
