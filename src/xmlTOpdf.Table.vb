' Lays out an XML table element as PDF rows through PDFlib. Table settings come from the node's
' attributes, with defaults. Each TR child goes to create_tablerow twice: once without drawing, to
' find where it would end, and once to draw it. If the row would end within 75 units of the bottom
' margin, a new page is started and the header rows are drawn again first.
Imports PDFlib_dotnet

Partial Public Class xmlTOpdf


    ''' <summary>
    ''' Params carries the page geometry and the running current_x/current_y; with DRAW False the
    ''' rows are only laid out, yet Params current_y still advances.
    ''' </summary>
    Private Sub create_table(ByRef Node As Object, ByRef Params As Dictionary(Of Object, Object), ByRef DRAW As Boolean)
        Dim table_params As New Dictionary(Of Object, Object)
        If Not IsNumeric(Node.getAttribute("pwidth")) Then
            ' Without a numeric pwidth the table spans the space between both page margins.
            table_params("width") = (Params("pagewidth") - (Params("pagemargin") * 2))
        Else
            ' pwidth is a percentage of that space: pagewidth 600, pagemargin 30 and pwidth 50
            ' give (600-60)*50/100 = 270.
            table_params("width") =
            CInt((Params("pagewidth") - (Params("pagemargin") * 2)) * Node.getAttribute("pwidth") / 100)
        End If
        If Not IsNumeric(Node.getAttribute("cellspacing")) Then
            table_params("cellspacing") = 0
        Else
            table_params("cellspacing") = Node.getAttribute("cellspacing")
        End If
        If Not IsNumeric(Node.getAttribute("cellpadding")) Then
            table_params("cellpadding") = 4
        Else
            table_params("cellpadding") = Node.getAttribute("cellpadding")
        End If
        If Not IsNumeric(Node.getAttribute("fontsize")) Then
            table_params("fontsize") = 8
        Else
            table_params("fontsize") = Node.getAttribute("fontsize")
        End If
        If Not IsNumeric(Node.getAttribute("trim")) Then
            table_params("trim") = 0
        Else
            table_params("trim") = Node.getAttribute("trim")
        End If
        If IsNull(Node.getAttribute("font")) Then
            table_params("font") = "Helvetica"
        Else
            table_params("font") = Node.getAttribute("font")
        End If
        If IsNull(Node.getAttribute("textalign")) Then
            table_params("textalign") = "left"
        Else
            table_params("textalign") = Node.getAttribute("textalign")
        End If
        table_params("margin") = 0
        ' With margin fixed at 0, RIGHT puts the table's right edge on the right page margin and
        ' CENTER centres its width on the page midpoint.
        Select Case UCase(Node.getAttribute("align"))
            Case "RIGHT"
                table_params("current_x") = (((Params("current_x") + Params("pagewidth") - Params("pagemargin")) - table_params("width")) - table_params("margin"))
            Case "CENTER"
                table_params("current_x") = (Params("current_x") + (Params("pagewidth") / 2)) - (table_params("width") / 2)
            Case Else
                table_params("current_x") = Params("current_x") + Params("pagemargin") + table_params("margin")
        End Select
        table_params("height") = 0
        table_params("current_y") = Params("current_y")
        ' The shallow clone keeps the table's attributes but no rows, so it holds only the header
        ' rows appended below.
        table_params("header") = Node.cloneNode(False)
        Dim CurrentChildNode As Object
        For Each CurrentChildNode In Node.childNodes
            If CurrentChildNode.NodeType = XmlNodeType.Element Then
                Select Case UCase(CurrentChildNode.Name)
                    Case "TR"
                        If CurrentChildNode.getAttribute("header") <> "" AndAlso CurrentChildNode.getAttribute("header") Then
                            table_params("header").appendChild(CurrentChildNode.cloneNode(True))
                        End If
                        ' This pass only lays out the row, moving current_y to where the row would
                        ' end, so that position can be tested against the page bottom.
                        Call create_tablerow(CurrentChildNode, table_params, False)
                        If DRAW = True Then
                            If table_params("current_y") <
                            (PDFPARAMS("pagemargin") + 75) Then
                                PDFLIB.end_page()
                                ' current_x is saved because create_page receives table_params; it
                                ' is restored before the row is drawn.
                                table_params("temp") = table_params("current_x")
                                create_page(table_params)
                                ' A header row is drawn once on the new page; any other row is
                                ' drawn after the stored headers.
                                If CurrentChildNode.getAttribute("header") <> "" AndAlso CurrentChildNode.getAttribute("header") Then
                                    table_params("current_x") = table_params("temp")
                                    Call create_tablerow(CurrentChildNode, table_params, True)
                                Else
                                    parse_node(table_params("header"), table_params, True)
                                    table_params("current_x") = table_params("temp")
                                    Call create_tablerow(CurrentChildNode, table_params, True)
                                End If
                            Else
                                ' The row fits, so current_y is rewound to the previous row's end,
                                ' undoing the layout pass.
                                table_params("current_y") = Params("current_y")
                                Call create_tablerow(CurrentChildNode, table_params, True)
                            End If
                        End If
                        ' Saved after every row, so that rewind starts from the last row's end.
                        Params("current_y") = table_params("current_y")
                End Select
            End If
        Next CurrentChildNode
        Params("current_y") = table_params("current_y")
        Params("current_x") = Params("current_x")
    End Sub

End Class
