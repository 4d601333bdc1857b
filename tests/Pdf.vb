' Runs reports as a caller does and reads the PDFs back with PdfPig.
Module Pdf

    Public Function Render(ByVal xml As String, Optional ByVal progress As Object = Nothing) As PdfDocument
        Dim report As New SelmeRen.xmlTOpdf("")
        report.CreateReport(xml, progress)
        Return PdfDocument.Open(CType(report.GetPDFData(), Byte()))
    End Function

    ' The bounds of the paths filled (or else stroked) in the colour r, g, b.
    Public Function Paths(ByVal page As Page, ByVal filled As Boolean, ByVal r As Double, ByVal g As Double, ByVal b As Double) As List(Of PdfRectangle)
        Return page.Paths.Where(Function(p) If(filled, p.IsFilled AndAlso IsColor(p.FillColor, r, g, b), p.IsStroked AndAlso IsColor(p.StrokeColor, r, g, b))) _
                         .Select(Function(p) p.GetBoundingRectangle().Value).ToList()
    End Function

    Private Function IsColor(ByVal color As IColor, ByVal r As Double, ByVal g As Double, ByVal b As Double) As Boolean
        Dim rgb = color.ToRGBValues()
        Return Math.Abs(rgb.Item1 - r) < 0.001 AndAlso Math.Abs(rgb.Item2 - g) < 0.001 AndAlso Math.Abs(rgb.Item3 - b) < 0.001
    End Function

    Public Function Find(ByVal page As Page, ByVal text As String) As Word
        Return page.GetWords().First(Function(w) w.Text = text)
    End Function

    ' Where the word's baseline starts and ends.
    Public Function StartOf(ByVal page As Page, ByVal text As String) As PdfPoint
        Return Find(page, text).Letters.First().StartBaseLine
    End Function

    Public Function EndOf(ByVal page As Page, ByVal text As String) As PdfPoint
        Return Find(page, text).Letters.Last().EndBaseLine
    End Function

End Module
