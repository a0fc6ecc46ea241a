' Plain stand-in for the chart areas, axes and enumerations of the web Chart control
' (System.Web.UI.DataVisualization.Charting); it is not the real library. Only the members the web
' application uses; the styling values are kept and not drawn.

Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Web.UI

Namespace System.Web.UI.DataVisualization.Charting

    ''' <summary>A plotting area with its two axes, declared in markup by name.</summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class ChartArea
        Private ReadOnly _axisX As New Axis()
        Private ReadOnly _axisY As New Axis()
        Private ReadOnly _area3DStyle As New ChartArea3DStyle()

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Property Name As String = ""
        Public Property BackColor As Color
        Public Property BorderColor As Color
        Public Property BorderDashStyle As ChartDashStyle
        Public Property BackSecondaryColor As Color
        Public Property ShadowColor As Color
        Public Property BackGradientStyle As GradientStyle

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property AxisX As Axis
            Get
                Return _axisX
            End Get
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property AxisY As Axis
            Get
                Return _axisY
            End Get
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Area3DStyle As ChartArea3DStyle
            Get
                Return _area3DStyle
            End Get
        End Property

        Friend Function SaveState() As Object()
            Return New Object() {Name, _axisX.Title, _axisX.Maximum, _axisX.MajorGrid.Enabled,
                                 _axisY.Title, _axisY.Maximum, _axisY.MajorGrid.Enabled}
        End Function

        Friend Sub LoadState(ByVal values As Object())
            _axisX.Title = CStr(values(1))
            _axisX.Maximum = CDbl(values(2))
            _axisX.MajorGrid.Enabled = CBool(values(3))
            _axisY.Title = CStr(values(4))
            _axisY.Maximum = CDbl(values(5))
            _axisY.MajorGrid.Enabled = CBool(values(6))
        End Sub
    End Class

    ''' <summary>The chart areas of a chart, by index or by name.</summary>
    Public Class ChartAreaCollection
        Inherits Collection(Of ChartArea)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As ChartArea
            Get
                Dim area As ChartArea = FindByName(name)
                If area Is Nothing Then Throw New ArgumentException("A chart element with the name '" & name & "' could not be found in the 'ChartAreaCollection'.")
                Return area
            End Get
        End Property

        ''' <summary>
        ''' FindByName is Friend in this stub, so pages can only look an area up through the name
        ''' indexer, which throws when no area has that name; in the real library FindByName is
        ''' public and returns Nothing when no element has the name.
        ''' </summary>
        Friend Function FindByName(ByVal name As String) As ChartArea
            For Each area As ChartArea In Me
                If area.Name = name Then Return area
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>An axis: its title, its maximum (NaN: automatic) and its major grid.</summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class Axis
        Private ReadOnly _majorGrid As New Grid()

        Public Property Title As String = ""
        Public Property Maximum As Double = Double.NaN
        Public Property LineColor As Color

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property MajorGrid As Grid
            Get
                Return _majorGrid
            End Get
        End Property
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
        Public Property LineColor As Color
        Public Property LineDashStyle As ChartDashStyle = ChartDashStyle.Solid
    End Class

    Public Class ChartArea3DStyle
        Public Property Enable3D As Boolean
        Public Property Rotation As Integer = 30
        Public Property Perspective As Integer
        Public Property Inclination As Integer = 30
        Public Property IsRightAngleAxes As Boolean = True
        Public Property WallWidth As Integer = 7
        Public Property IsClustered As Boolean
    End Class

    Public Enum SeriesChartType
        Line = 3
        Column = 10
        StackedColumn = 11
    End Enum

    Public Enum GradientStyle
        None = 0
        TopBottom = 3
    End Enum

    Public Enum ChartColorPalette
        None = 0
        BrightPastel = 2
    End Enum

    Public Enum ChartDashStyle
        NotSet = 0
        Dash = 1
        Solid = 5
    End Enum

End Namespace
