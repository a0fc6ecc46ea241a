' Plain stand-in for the web Chart control of System.Web.UI.DataVisualization.Charting; it is not
' the real library. It holds only the members the web application uses. It draws no picture: it
' renders each series as an HTML table of its points (x, y and tooltip), and it keeps its series
' and axis settings through postbacks in control state, because the dashboard builds its charts
' on the first request only and rebuilds one chart when its filters are saved.

Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace System.Web.UI.DataVisualization.Charting

    ''' <summary>
    ''' The chart web control. In markup the collections ChartAreas and Series are inner
    ''' properties, for example &lt;ChartAreas&gt;&lt;asp:ChartArea Name="chartArea" /&gt;&lt;/ChartAreas&gt;.
    ''' </summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class Chart
        Inherits WebControl

        Private ReadOnly _series As New SeriesCollection()
        Private ReadOnly _chartAreas As New ChartAreaCollection()

        ''' <summary>Raised once per rendering, after the series are rendered, with the chart itself
        ''' as the painted element and a graphics surface of the chart's size.</summary>
        Public Event PostPaint As EventHandler(Of ChartPaintEventArgs)

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Series As SeriesCollection
            Get
                Return _series
            End Get
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property ChartAreas As ChartAreaCollection
            Get
                Return _chartAreas
            End Get
        End Property

        Public Property Palette As ChartColorPalette
        Public Property BackSecondaryColor As Color
        Public Property BackGradientStyle As GradientStyle
        Public Property BorderlineWidth As Integer = 1
        Public Property BorderlineColor As Color

#Region "State through postbacks"

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            If Page IsNot Nothing Then Page.RegisterRequiresControlState(Me)
        End Sub

        ''' <summary>
        ''' The state is the list of series (name, legend text, type, colours, tooltip, points) and
        ''' the axis titles and maxima of each chart area, in plain arrays.
        ''' </summary>
        Protected Overrides Function SaveControlState() As Object
            Dim seriesState As New ArrayList()
            For Each s As Series In _series
                seriesState.Add(s.SaveState())
            Next
            Dim areaState As New ArrayList()
            For Each a As ChartArea In _chartAreas
                areaState.Add(a.SaveState())
            Next
            Return New Pair(seriesState, areaState)
        End Function

        Protected Overrides Sub LoadControlState(ByVal savedState As Object)
            Dim state As Pair = TryCast(savedState, Pair)
            If state Is Nothing Then Return
            _series.Clear()
            For Each item As Object In CType(state.First, ArrayList)
                _series.Add(Charting.Series.FromState(CType(item, Object())))
            Next
            For Each item As Object In CType(state.Second, ArrayList)
                Dim values As Object() = CType(item, Object())
                Dim name As String = CStr(values(0))
                Dim area As ChartArea = _chartAreas.FindByName(name)
                If area Is Nothing Then
                    area = New ChartArea(name)
                    _chartAreas.Add(area)
                End If
                area.LoadState(values)
            Next
        End Sub

#End Region

#Region "Rendering"

        ''' <summary>
        ''' Renders one table per series: a caption with the legend text (or the series name), a
        ''' header row with the axis titles of the first chart area, then one row per point with the
        ''' x label and the y value (invariant culture); a point's tooltip is the title of its row.
        ''' </summary>
        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim xTitle As String = ""
            Dim yTitle As String = ""
            If _chartAreas.Count > 0 Then
                xTitle = _chartAreas(0).AxisX.Title
                yTitle = _chartAreas(0).AxisY.Title
            End If
            For Each s As Series In _series
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "chart-series")
                writer.AddAttribute("data-series", s.Name)
                writer.AddAttribute("data-charttype", s.ChartType.ToString())
                If Not s.Color.IsEmpty Then writer.AddAttribute("data-color", ColorTranslator.ToHtml(s.Color))
                If Not String.IsNullOrEmpty(s.ToolTip) Then writer.AddAttribute(HtmlTextWriterAttribute.Title, s.ToolTip)
                writer.RenderBeginTag(HtmlTextWriterTag.Table)

                writer.RenderBeginTag(HtmlTextWriterTag.Caption)
                writer.WriteEncodedText(If(String.IsNullOrEmpty(s.LegendText), s.Name, s.LegendText))
                writer.RenderEndTag()

                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                writer.WriteEncodedText(If(xTitle, ""))
                writer.RenderEndTag()
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                writer.WriteEncodedText(If(yTitle, ""))
                writer.RenderEndTag()
                writer.RenderEndTag()

                For Each p As DataPoint In s.Points
                    If Not String.IsNullOrEmpty(p.ToolTip) Then writer.AddAttribute(HtmlTextWriterAttribute.Title, p.ToolTip)
                    writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.WriteEncodedText(p.XLabel)
                    writer.RenderEndTag()
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.WriteEncodedText(If(p.YValues.Length > 0, p.YValues(0).ToString(CultureInfo.InvariantCulture), ""))
                    writer.RenderEndTag()
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            Next
            RaisePostPaint()
        End Sub

        ''' <summary>
        ''' The handlers draw on an off-screen bitmap of the chart's size (300 x 300 pixels when no
        ''' size is set), which is then dropped. Without a graphics library the event is not raised.
        ''' </summary>
        Private Sub RaisePostPaint()
            Dim w As Integer = If(Width.IsEmpty, 300, Math.Max(1, CInt(Width.Value)))
            Dim h As Integer = If(Height.IsEmpty, 300, Math.Max(1, CInt(Height.Value)))
            Dim bmp As Bitmap
            Try
                bmp = New Bitmap(w, h)
            Catch ex As Exception
                Return
            End Try
            Using bmp
                Using g As Graphics = Graphics.FromImage(bmp)
                    RaiseEvent PostPaint(Me, New ChartPaintEventArgs(Me, Me, New ChartGraphics(g)))
                End Using
            End Using
        End Sub

#End Region

    End Class

    ''' <summary>The arguments of Chart.PostPaint.</summary>
    Public Class ChartPaintEventArgs
        Inherits EventArgs

        Private ReadOnly _chart As Chart
        Private ReadOnly _element As Object
        Private ReadOnly _graphics As ChartGraphics

        Friend Sub New(ByVal chart As Chart, ByVal element As Object, ByVal graphics As ChartGraphics)
            _chart = chart
            _element = element
            _graphics = graphics
        End Sub

        Public ReadOnly Property Chart As Chart
            Get
                Return _chart
            End Get
        End Property

        Public ReadOnly Property ChartElement As Object
            Get
                Return _element
            End Get
        End Property

        Public ReadOnly Property ChartGraphics As ChartGraphics
            Get
                Return _graphics
            End Get
        End Property
    End Class

    ''' <summary>The drawing surface handed to PostPaint handlers.</summary>
    Public Class ChartGraphics
        Private ReadOnly _graphics As Graphics

        Friend Sub New(ByVal graphics As Graphics)
            _graphics = graphics
        End Sub

        Public ReadOnly Property Graphics As Graphics
            Get
                Return _graphics
            End Get
        End Property
    End Class

End Namespace
