' Stand-in for the ASP.NET Chart control (System.Web.UI.DataVisualization.Charting, the framework's
' System.Web.DataVisualization.dll), which Mono does not have. It has the members the project's pages use
' and draws the series they fill (columns, stacked columns, lines) to a PNG with System.Drawing (libgdiplus
' under Mono), written inline in an <img> tag, with the points' tooltips in an image map.

Namespace System.Web.UI.DataVisualization.Charting

    Public Enum SeriesChartType
        Line = 3
        Column = 10
        StackedColumn = 11
    End Enum

    Public Enum GradientStyle
        None = 0
        TopBottom = 2
    End Enum

    Public Enum ChartColorPalette
        None = 0
        BrightPastel = 1
    End Enum

    Public Enum ChartDashStyle
        NotSet = 0
        Dash = 1
        Solid = 5
    End Enum

    <ParseChildren(True), PersistChildren(False)>
    Public Class Chart
        Inherits WebControl

        Private Shared ReadOnly PaletteColors As Color() = {Color.FromArgb(&H41, &H8C, &HF0), Color.FromArgb(&HFC, &HB4, &H41),
            Color.FromArgb(&HE0, &H40, &HA), Color.FromArgb(5, &H64, &H92), Color.FromArgb(&HBF, &HBF, &HBF), Color.FromArgb(&H1A, &H3B, &H69)}

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Series As New SeriesCollection
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property ChartAreas As New ChartAreaCollection
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Titles As New TitleCollection
        Public Property Palette As ChartColorPalette = ChartColorPalette.BrightPastel
        Public Property BackSecondaryColor As Color
        Public Property BackGradientStyle As GradientStyle
        Public Property BorderlineWidth As Integer = 1
        Public Property BorderlineColor As Color

        ''' <summary>Raised once the chart is drawn, with the drawing surface, before the image is written.</summary>
        Public Event PostPaint As EventHandler(Of ChartPaintEventArgs)

        Public Overrides Property Width As Unit
            Get
                Return If(MyBase.Width.IsEmpty, Unit.Pixel(300), MyBase.Width)
            End Get
            Set(ByVal value As Unit)
                MyBase.Width = value
            End Set
        End Property

        Public Overrides Property Height As Unit
            Get
                Return If(MyBase.Height.IsEmpty, Unit.Pixel(300), MyBase.Height)
            End Get
            Set(ByVal value As Unit)
                MyBase.Height = value
            End Set
        End Property

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim w As Integer = CInt(Width.Value), h As Integer = CInt(Height.Value)
            Dim areas As New List(Of String)
            Dim png As String
            Using bmp As New Bitmap(w, h), g As Graphics = Graphics.FromImage(bmp)
                Draw(g, w, h, areas)
                RaiseEvent PostPaint(Me, New ChartPaintEventArgs(Me, New ChartGraphics(g)))
                Using ms As New MemoryStream
                    bmp.Save(ms, ImageFormat.Png)
                    png = Convert.ToBase64String(ms.ToArray())
                End Using
            End Using
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
            writer.AddAttribute(HtmlTextWriterAttribute.Src, "data:image/png;base64," & png)
            writer.AddAttribute(HtmlTextWriterAttribute.Width, w.ToString())
            writer.AddAttribute(HtmlTextWriterAttribute.Height, h.ToString())
            writer.AddAttribute(HtmlTextWriterAttribute.Alt, If(Titles.Count > 0, Titles(0).Text, ID))
            writer.AddAttribute("usemap", "#" & ClientID & "_map")
            If CssClass <> "" Then writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass)
            writer.RenderBeginTag(HtmlTextWriterTag.Img)
            writer.RenderEndTag()
            writer.AddAttribute(HtmlTextWriterAttribute.Name, ClientID & "_map")
            writer.RenderBeginTag(HtmlTextWriterTag.Map)
            For Each a As String In areas
                writer.Write(a)
            Next
            writer.RenderEndTag()
        End Sub

        Private Shared Sub Fill(ByVal g As Graphics, ByVal r As RectangleF, ByVal c1 As Color, ByVal c2 As Color, ByVal style As GradientStyle)
            If c1.IsEmpty OrElse r.Width <= 0 OrElse r.Height <= 0 Then Return
            If style = GradientStyle.TopBottom AndAlso Not c2.IsEmpty Then
                Using b As New LinearGradientBrush(r, c1, c2, LinearGradientMode.Vertical)
                    g.FillRectangle(b, r)
                End Using
            Else
                Using b As New SolidBrush(c1)
                    g.FillRectangle(b, r)
                End Using
            End If
        End Sub

        Private Shared Function Tip(ByVal s As Series, ByVal p As DataPoint) As String
            Dim t As String = If(p.ToolTip <> "", p.ToolTip, s.ToolTip)
            Return HttpUtility.HtmlAttributeEncode(t)
        End Function

        Private Shared Sub AddArea(ByVal map As List(Of String), ByVal shape As String, ByVal coords As String, ByVal s As Series, ByVal p As DataPoint)
            If p.ToolTip <> "" OrElse s.ToolTip <> "" Then map.Add(String.Format("<area shape=""{0}"" coords=""{1}"" title=""{2}"" alt="""" />", shape, coords, Tip(s, p)))
        End Sub

        Private Sub Draw(ByVal g As Graphics, ByVal w As Integer, ByVal h As Integer, ByVal map As List(Of String))
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.White)
            Fill(g, New RectangleF(0, 0, w, h), BackColor, BackSecondaryColor, BackGradientStyle)
            If Not BorderlineColor.IsEmpty AndAlso BorderlineWidth > 0 Then
                Using p As New Pen(BorderlineColor, BorderlineWidth)
                    g.DrawRectangle(p, 0, 0, w - 1, h - 1)
                End Using
            End If
            Dim font As New Font(FontFamily.GenericSansSerif, 8)
            Dim bold As New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold)
            Dim center As New StringFormat With {.Alignment = StringAlignment.Center}
            Dim top As Single = 4
            For Each t As Title In Titles
                g.DrawString(t.Text, bold, Brushes.Black, New RectangleF(0, top, w, 18), center)
                top += 18
            Next
            Dim area As ChartArea = If(ChartAreas.Count > 0, ChartAreas(0), New ChartArea)
            Dim legend As Boolean = Series.Any(Function(s) s.LegendText <> "")
            Dim bottom As Single = h - 20 - If(area.AxisX.Title <> "", 16, 0) - If(legend, 18, 0)
            Dim left As Single = 58 + If(area.AxisY.Title <> "", 16, 0)
            Dim plot As New RectangleF(left, top + 8, w - left - 12, bottom - top - 8)
            If plot.Width < 10 OrElse plot.Height < 10 Then Return
            Fill(g, plot, area.BackColor, area.BackSecondaryColor, area.BackGradientStyle)

            ' Categories: the points' X labels; columns side by side, stacked columns one on the other.
            Dim n As Integer = If(Series.Count = 0, 0, Series.Max(Function(s) s.Points.Count))
            Dim stacked = Series.Where(Function(s) s.ChartType = SeriesChartType.StackedColumn).ToList()
            Dim columns = Series.Where(Function(s) s.ChartType = SeriesChartType.Column).ToList()
            Dim hi As Double = 0, lo As Double = 0
            For i As Integer = 0 To n - 1
                Dim up As Double = 0, down As Double = 0
                For Each s As Series In Series
                    If i >= s.Points.Count Then Continue For
                    Dim v As Double = s.Points(i).YValues(0)
                    If s.ChartType = SeriesChartType.StackedColumn Then
                        If v > 0 Then up += v Else down += v
                    Else
                        hi = Math.Max(hi, v) : lo = Math.Min(lo, v)
                    End If
                Next
                hi = Math.Max(hi, up) : lo = Math.Min(lo, down)
            Next
            If Not Double.IsNaN(area.AxisY.Maximum) Then hi = area.AxisY.Maximum
            If hi <= lo Then hi = lo + 1
            Dim [step] As Double = Math.Pow(10, Math.Floor(Math.Log10((hi - lo) / 5)))
            For Each m As Double In {1, 2, 5, 10}
                If (hi - lo) / ([step] * m) <= 6 Then [step] *= m : Exit For
            Next
            If Double.IsNaN(area.AxisY.Maximum) Then hi = Math.Ceiling(hi / [step]) * [step]
            lo = Math.Floor(lo / [step]) * [step]
            Dim Y = Function(v As Double) CSng(plot.Bottom - (v - lo) / (hi - lo) * plot.Height)

            Dim right As New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}
            Using gp As New Pen(If(area.AxisY.MajorGrid.LineColor.IsEmpty, Color.LightGray, area.AxisY.MajorGrid.LineColor))
                If area.AxisY.MajorGrid.LineDashStyle = ChartDashStyle.Dash Then gp.DashStyle = DashStyle.Dash
                Dim v As Double = lo
                While v <= hi + [step] / 1000
                    If area.AxisY.MajorGrid.Enabled Then g.DrawLine(gp, plot.Left, Y(v), plot.Right, Y(v))
                    g.DrawString(v.ToString("#,##0.##"), font, Brushes.Black, New RectangleF(0, Y(v) - 8, plot.Left - 4, 16), right)
                    v += [step]
                End While
            End Using
            Dim slot As Single = If(n = 0, plot.Width, plot.Width / n)
            Dim groups As Integer = columns.Count + If(stacked.Count > 0, 1, 0)
            Dim barW As Single = slot * 0.8F / Math.Max(groups, 1)
            g.SetClip(New RectangleF(0, plot.Top, w, h)) ' values over the axis maximum are cut off at the top
            Dim labelEvery As Integer = If(area.AxisX.Interval > 0, CInt(area.AxisX.Interval), Math.Max(1, CInt(Math.Ceiling(n * 50 / plot.Width))))
            For i As Integer = 0 To n - 1
                Dim x0 As Single = plot.Left + i * slot + slot * 0.1F
                If area.AxisX.MajorGrid.Enabled AndAlso i > 0 Then g.DrawLine(Pens.LightGray, plot.Left + i * slot, plot.Top, plot.Left + i * slot, plot.Bottom)
                Dim label As String = Series.Where(Function(s) i < s.Points.Count).Select(Function(s) s.Points(i).AxisLabel).FirstOrDefault()
                If i Mod labelEvery = 0 Then g.DrawString(label, font, Brushes.Black, New RectangleF(plot.Left + (i - labelEvery / 2.0F + 0.5F) * slot, plot.Bottom + 3, slot * labelEvery, 14), center)
                Dim up As Double = 0, down As Double = 0
                For Each s As Series In Series
                    If i >= s.Points.Count OrElse s.ChartType = SeriesChartType.Line Then Continue For
                    Dim v As Double = s.Points(i).YValues(0), b As Double = 0
                    Dim x As Single = x0 + If(s.ChartType = SeriesChartType.StackedColumn, columns.Count, columns.IndexOf(s)) * barW
                    If s.ChartType = SeriesChartType.StackedColumn Then
                        If v >= 0 Then b = up : up += v Else b = down : down += v
                    End If
                    Dim r As New RectangleF(x, Math.Min(Y(b), Y(b + v)), barW, Math.Abs(Y(b + v) - Y(b)))
                    Fill(g, r, SeriesColor(s), s.BackSecondaryColor, s.BackGradientStyle)
                    AddArea(map, "rect", String.Format("{0},{1},{2},{3}", CInt(r.Left), CInt(r.Top), CInt(r.Right), CInt(r.Bottom)), s, s.Points(i))
                Next
            Next
            For Each s As Series In Series.Where(Function(x) x.ChartType = SeriesChartType.Line)
                Dim pts = s.Points.Select(Function(p, i) New PointF(plot.Left + (i + 0.5F) * slot, Y(p.YValues(0)))).ToArray()
                Using p As New Pen(SeriesColor(s), Math.Max(1, s.BorderWidth))
                    If pts.Length > 1 Then g.DrawLines(p, pts)
                End Using
                For i As Integer = 0 To pts.Length - 1
                    AddArea(map, "circle", String.Format("{0},{1},5", CInt(pts(i).X), CInt(pts(i).Y)), s, s.Points(i))
                Next
            Next
            g.ResetClip()
            Using ap As New Pen(If(area.AxisY.LineColor.IsEmpty, Color.Black, area.AxisY.LineColor))
                g.DrawLine(ap, plot.Left, plot.Top, plot.Left, plot.Bottom)
                g.DrawLine(Pens.Black, plot.Left, Y(Math.Max(lo, 0)), plot.Right, Y(Math.Max(lo, 0)))
            End Using
            If area.AxisX.Title <> "" Then g.DrawString(area.AxisX.Title, font, Brushes.Black, New RectangleF(plot.Left, plot.Bottom + 18, plot.Width, 14), center)
            If area.AxisY.Title <> "" Then
                g.TranslateTransform(4, plot.Bottom)
                g.RotateTransform(-90)
                g.DrawString(area.AxisY.Title, font, Brushes.Black, New RectangleF(0, 0, plot.Height, 14), center)
                g.ResetTransform()
            End If
            If legend Then
                Dim x As Single = 8
                For Each s As Series In Series
                    Dim text As String = If(s.LegendText <> "", s.LegendText, "Series" & (Series.IndexOf(s) + 1))
                    Fill(g, New RectangleF(x, h - 16, 10, 10), SeriesColor(s), s.BackSecondaryColor, s.BackGradientStyle)
                    g.DrawString(text, font, Brushes.Black, x + 12, h - 18)
                    x += 24 + g.MeasureString(text, font).Width
                Next
            End If
        End Sub

        Private Function SeriesColor(ByVal s As Series) As Color
            If Not s.Color.IsEmpty Then Return s.Color
            Return PaletteColors(Series.IndexOf(s) Mod PaletteColors.Length)
        End Function
    End Class

    Public Class Series
        Public Property ChartType As SeriesChartType = SeriesChartType.Column
        Public Property Color As Color
        Public Property BackSecondaryColor As Color
        Public Property BackGradientStyle As GradientStyle
        Public Property BorderWidth As Integer = 1
        Public Property LegendText As String = ""
        Public Property ToolTip As String = ""
        Public Property LegendToolTip As String = ""
        Public Property LabelToolTip As String = ""
        Public ReadOnly Property Points As New DataPointCollection
    End Class

    Public Class SeriesCollection
        Inherits Collection(Of Series)
    End Class

    Public Class DataPoint
        Public Property AxisLabel As String = ""
        Public Property YValues As Double() = {0}
        Public Property ToolTip As String = ""

        Public Sub SetValueY(ByVal ParamArray yValue As Object())
            YValues = yValue.Select(Function(v) If(v Is Nothing OrElse IsDBNull(v), 0.0, Convert.ToDouble(v))).ToArray()
        End Sub
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)

        Public Function AddXY(ByVal xValue As Object, ByVal ParamArray yValue As Object()) As Integer
            Dim p As New DataPoint With {.AxisLabel = Convert.ToString(xValue)}
            p.SetValueY(yValue)
            Add(p)
            Return Count - 1
        End Function

        ''' <summary>One point per record; when both sources are the same reader or view, x and y come from one record.</summary>
        Public Sub DataBindXY(ByVal xValue As IEnumerable, ByVal xField As String, ByVal yValue As IEnumerable, ByVal yFields As String)
            Dim Field = Function(item As Object, name As String) As Object
                            If TypeOf item Is IDataRecord Then Return DirectCast(item, IDataRecord)(name)
                            If TypeOf item Is DataRowView Then Return DirectCast(item, DataRowView)(name)
                            Return item
                        End Function
            If xValue Is yValue Then
                For Each item As Object In xValue
                    AddXY(Field(item, xField), Field(item, yFields))
                Next
            Else
                Dim ys As IEnumerator = yValue.GetEnumerator()
                For Each item As Object In xValue
                    If Not ys.MoveNext() Then Exit For
                    AddXY(Field(item, xField), Field(ys.Current, yFields))
                Next
            End If
        End Sub
    End Class

    Public Class ChartArea
        Public Property Name As String = ""
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisY As New Axis
        Public ReadOnly Property Area3DStyle As New ChartArea3DStyle
        Public Property BackColor As Color
        Public Property BackSecondaryColor As Color
        Public Property BackGradientStyle As GradientStyle
        Public Property BorderColor As Color
        Public Property BorderDashStyle As ChartDashStyle
        Public Property ShadowColor As Color
    End Class

    Public Class ChartAreaCollection
        Inherits Collection(Of ChartArea)

        ''' <summary>The area of that name; one is added when the markup declares none of it.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As ChartArea
            Get
                Dim a As ChartArea = Me.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If a Is Nothing Then
                    a = New ChartArea With {.Name = name}
                    Add(a)
                End If
                Return a
            End Get
        End Property
    End Class

    Public Class ChartArea3DStyle
        Public Property Enable3D As Boolean
        Public Property Rotation As Integer
        Public Property Perspective As Integer
        Public Property Inclination As Integer
        Public Property IsRightAngleAxes As Boolean
        Public Property WallWidth As Integer
        Public Property IsClustered As Boolean
    End Class

    Public Class Axis
        Public Property Title As String = ""
        Public Property Maximum As Double = Double.NaN
        Public Property Interval As Double
        Public Property LineColor As Color
        Public ReadOnly Property MajorGrid As New Grid
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
        Public Property LineColor As Color
        Public Property LineDashStyle As ChartDashStyle
    End Class

    Public Class Title
        Public Property Text As String = ""
    End Class

    Public Class TitleCollection
        Inherits Collection(Of Title)

        Public Overloads Function Add(ByVal text As String) As Title
            Dim t As New Title With {.Text = text}
            Add(t)
            Return t
        End Function
    End Class

    Public Class ChartGraphics
        Public ReadOnly Property Graphics As Graphics

        Friend Sub New(ByVal g As Graphics)
            Graphics = g
        End Sub
    End Class

    Public Class ChartPaintEventArgs
        Inherits EventArgs
        Public ReadOnly Property Chart As Chart
        Public ReadOnly Property ChartElement As Object
        Public ReadOnly Property ChartGraphics As ChartGraphics

        Friend Sub New(ByVal c As Chart, ByVal g As ChartGraphics)
            Chart = c : ChartElement = c : ChartGraphics = g
        End Sub
    End Class

End Namespace
