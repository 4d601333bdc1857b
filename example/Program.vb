' Turns a report XML file into a PDF file:
' dotnet run --project example -- IN.xml OUT.pdf [licence key]
Module Program

    ' The progress object that CreateReport sets; it prints each new Position as position/max.
    Class Progress
        Public Property Min As Integer
        Public Property Max As Integer
        Private mPosition As Integer
        Public Property Position As Integer
            Get
                Return mPosition
            End Get
            Set(ByVal value As Integer)
                mPosition = value
                Console.WriteLine(value & "/" & Max)
            End Set
        End Property
    End Class

    Sub Main(ByVal args As String())
        Dim report As New SelmeRen.xmlTOpdf(If(args.Length > 2, args(2), ""))
        report.CreateReport(File.ReadAllText(args(0)), New Progress)
        File.WriteAllBytes(args(1), report.GetPDFData())
    End Sub

End Module
