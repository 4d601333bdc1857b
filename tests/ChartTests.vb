' Charts take their colours from the report's colour list: the first three are
' r/g/b 0.9216/0.8627/0.4549, 0.7137/0.702/0.4471 and 0.902/0.902/0.9804, and each darker rr/gg/bb
' is 0.2 below. A chart is 100 high and as wide as the space between the margins, 25 to 587.
Public Class ChartTests

    ''' <summary>
    ''' Bars scale to the top gridline, 50 for a largest value of 40, over the 100 point chart
    ''' height, so 40 gives 80 points and 25 gives 50.
    ''' </summary>
    <Fact>
    Public Sub BarChart_ScalesBarsToTheTopGridlineAndLabelsThem()
        Using pdf = Render("<report><barchart grid=""true""><slice name=""North"">40</slice><slice name=""South"">25</slice></barchart></report>")
            Dim page = pdf.GetPage(1)
            Assert.Contains("North", page.Text)
            Assert.Contains("South", page.Text)
            For Each label In {"0", "10", "20", "30", "40", "50"}
                Assert.Contains(page.GetWords(), Function(w) w.Text = label)
            Next
            Assert.Equal(6, Paths(page, False, 0.7, 0.7, 0.7).Count)
            Assert.Equal(80, Paths(page, True, 0.9216, 0.8627, 0.4549).Single().Height, 1)
            Assert.Equal(50, Paths(page, True, 0.7137, 0.702, 0.4471).Single().Height, 1)
        End Using
        ' A height that the gridline count does not divide still spreads the gridlines over it.
        Using pdf = Render("<report><barchart grid=""true"" height=""135""><slice>130</slice></barchart></report>")
            ' These are the bottoms of the grey gridlines, lowest first, so index 0 is the zero
            ' line.
            Dim grid = Paths(pdf.GetPage(1), False, 0.7, 0.7, 0.7).Select(Function(l) l.Bottom).OrderBy(Function(y) y).ToList()
            Assert.Equal(135, grid.Last() - grid.First(), 1)
            ' The bar of 130 must end on the gridline at index 13, so bars and gridlines keep one
            ' scale over the 135 points.
            Assert.Equal(grid(13), Paths(pdf.GetPage(1), True, 0.9216, 0.8627, 0.4549).Single().Top, 1)
        End Using
    End Sub

    ''' <summary>
    ''' Clustered 2 captions each pair of slices only with its last name, and transparent bars are
    ''' outlined, two of them in the first colour.
    ''' </summary>
    <Fact>
    Public Sub BarChart_ClustersShareOneCaptionAndTransparentBarsAreOutlined()
        Using pdf = Render("<report><barchart clustered=""2"" transparent=""true""><slice name=""A1"">4</slice><slice name=""A2"">3</slice><slice name=""B1"">2</slice><slice name=""B2"">1</slice></barchart></report>")
            Dim page = pdf.GetPage(1)
            Assert.DoesNotContain("A1", page.Text)
            Assert.Contains("A2", page.Text)
            Assert.DoesNotContain("B1", page.Text)
            Assert.Contains("B2", page.Text)
            Assert.Empty(Paths(page, True, 0.9216, 0.8627, 0.4549))
            Assert.Equal(2, Paths(page, False, 0.9216, 0.8627, 0.4549).Count)
            ' Without grid set, no gridlines are drawn.
            Assert.Empty(Paths(page, False, 0.7, 0.7, 0.7))
        End Using
    End Sub

    ''' <summary>
    ''' The {0} takes the chart attributes: once plot, depth, grid and height, and once none at all.
    ''' </summary>
    <Fact>
    Public Sub LineChart_NamesTheFirstSeriesPointsAndMarksEveryPoint()
        Dim xml = "<report><linechart {0}><plotline><plotpoint name=""Jan"">10</plotpoint><plotpoint name=""Feb"">20</plotpoint></plotline>" &
                  "<plotline><plotpoint name=""Mar"">5</plotpoint><plotpoint>15</plotpoint></plotline></linechart></report>"
        Using pdf = Render(String.Format(xml, "plot=""1"" depth=""2"" grid=""true"" height=""135"""))
            Dim page = pdf.GetPage(1)
            Assert.Contains("Jan", page.Text)
            Assert.Contains("Feb", page.Text)
            ' Point names come only from the first series, so Mar is never written.
            Assert.DoesNotContain("Mar", page.Text)
            Dim grid = Paths(page, False, 0.7, 0.7, 0.7).Select(Function(l) l.Bottom).ToList()
            Assert.Equal(135, grid.Max() - grid.Min(), 1)
            ' The one stroked path in the first colour is the first series' line.
            Assert.Equal(1, Paths(page, False, 0.9216, 0.8627, 0.4549).Count)
            ' Markers fill in the darker shades, 0.2 below each channel of the first two colours,
            ' so 0.9216 becomes 0.7216; two points per series give four markers, each 4 wide.
            Dim markers = Paths(page, True, 0.7216, 0.6627, 0.2549).Concat(Paths(page, True, 0.5137, 0.502, 0.2471)).ToList()
            Assert.Equal(4, markers.Count)
            Assert.All(markers, Sub(m) Assert.Equal(4, m.Width, 1))
        End Using
        ' Without plot, no markers are drawn.
        Using pdf = Render(String.Format(xml, ""))
            Assert.Empty(Paths(pdf.GetPage(1), True, 0.7216, 0.6627, 0.2549))
        End Using
    End Sub

    ''' <summary>
    ''' Three slices fill one wedge each in the first three colours, and depth 3 adds two paths in
    ''' the darker first colour.
    ''' </summary>
    <Fact>
    Public Sub PieChart_DrawsAWedgePerSliceOverItsDepthLayers()
        Using pdf = Render("<report><piechart depth=""3""><slice>50</slice><slice>30</slice><slice>20</slice></piechart></report>")
            Dim page = pdf.GetPage(1)
            ' Without align the pie starts at the left margin; half of it is the top half.
            Dim half = Paths(page, True, 0.9216, 0.8627, 0.4549).Single()
            ' The first wedge, the top half for 50 of 100, spans margin to margin with its top at
            ' 699.
            Assert.Equal(25, half.Left, 0)
            Assert.Equal(587, half.Right, 0)
            Assert.Equal(699, half.Top, 0)
            Assert.Single(Paths(page, True, 0.7137, 0.702, 0.4471))
            Assert.Single(Paths(page, True, 0.902, 0.902, 0.9804))
            Assert.Equal(2, Paths(page, True, 0.7216, 0.6627, 0.2549).Count)
        End Using
    End Sub

    <Fact>
    Public Sub Image_IsPlacedScaledAtItsAlignment_AndAMissingFileIsNamed()
        ' Scale 0.5 and right alignment give a 100 by 30 image whose right edge sits on the right
        ' margin, 587.
        Dim logo = Path.Combine(AppContext.BaseDirectory, "logo.jpg")
        Using pdf = Render($"<report><image source=""{logo}"" scale=""0.5"" align=""right""/><text>After</text></report>")
            Dim page = pdf.GetPage(1)
            Dim image = page.GetImages().Single().BoundingBox
            Assert.Equal(100, image.Width, 1)
            Assert.Equal(30, image.Height, 1)
            Assert.Equal(587, image.Right, 1)
            Assert.Equal(698, image.Top, 1)
            ' The image bottom is 698 - 30 = 668, and the next text's baseline falls 8 below that.
            Assert.Equal(668 - 8, StartOf(page, "After").Y, 1)
        End Using
        Dim missing = Path.Combine(AppContext.BaseDirectory, "missing.jpg")
        ' An image file that does not exist makes rendering throw, with the file name in the
        ' message.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Render($"<report><image source=""{missing}""/></report>"))
        Assert.Contains("missing.jpg", ex.Message)
    End Sub

    ''' <summary>
    ''' Chart index 1 draws an 8 point swatch in the second colour at the left margin, and its text
    ''' starts at 25 + 8 + 4 = 37.
    ''' </summary>
    <Fact>
    Public Sub Legend_DrawsTheSwatchOfAKnownChartIndexOnly()
        Using pdf = Render("<report><text chartindex=""1"">South</text><text chartindex=""9"">Nine</text></report>")
            Dim page = pdf.GetPage(1)
            Dim swatch = Paths(page, True, 0.7137, 0.702, 0.4471).Single()
            Assert.Equal(25, swatch.Left, 1)
            Assert.Equal(8, swatch.Width, 1)
            Assert.Equal(37, StartOf(page, "South").X, 1)
            ' Index 9 draws no swatch yet keeps the same 37 point indent.
            Assert.Equal(37, StartOf(page, "Nine").X, 1)
            ' Only one 8 wide filled path exists on the page, the swatch for index 1.
            Assert.Single(page.Paths, Function(p) p.IsFilled AndAlso Math.Abs(p.GetBoundingRectangle().Value.Width - 8) < 0.1)
        End Using
    End Sub

End Class
