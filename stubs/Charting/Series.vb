' Plain stand-in for the series and data points of the web Chart control
' (System.Web.UI.DataVisualization.Charting); it is not the real library. Only the members the web
' application uses: the points are kept as given (x label, y values, tooltip) for the plain
' rendering of Chart.

Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Drawing
Imports System.Globalization
Imports System.Web.UI

Namespace System.Web.UI.DataVisualization.Charting

    ''' <summary>One series of a chart: its points and how it is shown.</summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class Series
        Private ReadOnly _points As New DataPointCollection()

        Public Sub New()
        End Sub

        Public Property Name As String = ""
        Public Property ChartType As SeriesChartType = SeriesChartType.Column
        Public Property Color As Color
        Public Property BackSecondaryColor As Color
        Public Property BackGradientStyle As GradientStyle
        Public Property BorderWidth As Integer = 1
        Public Property LegendText As String = ""
        Public Property ToolTip As String = ""
        Public Property LegendToolTip As String = ""
        Public Property LabelToolTip As String = ""

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Points As DataPointCollection
            Get
                Return _points
            End Get
        End Property

        Private Shared Function ColorState(ByVal c As Color) As Object
            If c.IsEmpty Then Return Nothing
            Return c.ToArgb()
        End Function

        Private Shared Function StateColor(ByVal value As Object) As Color
            If value Is Nothing Then Return Color.Empty
            Return Color.FromArgb(CInt(value))
        End Function

        Friend Function SaveState() As Object()
            Dim points As New ArrayList()
            For Each p As DataPoint In _points
                points.Add(p.SaveState())
            Next
            Return New Object() {Name, CInt(ChartType), ColorState(Color), ColorState(BackSecondaryColor), CInt(BackGradientStyle),
                                 BorderWidth, LegendText, ToolTip, LegendToolTip, LabelToolTip, points}
        End Function

        Friend Shared Function FromState(ByVal values As Object()) As Series
            Dim s As New Series()
            s.Name = CStr(values(0))
            s.ChartType = CType(CInt(values(1)), SeriesChartType)
            s.Color = StateColor(values(2))
            s.BackSecondaryColor = StateColor(values(3))
            s.BackGradientStyle = CType(CInt(values(4)), GradientStyle)
            s.BorderWidth = CInt(values(5))
            s.LegendText = CStr(values(6))
            s.ToolTip = CStr(values(7))
            s.LegendToolTip = CStr(values(8))
            s.LabelToolTip = CStr(values(9))
            For Each item As Object In CType(values(10), ArrayList)
                s._points.Add(DataPoint.FromState(CType(item, Object())))
            Next
            Return s
        End Function
    End Class

    ''' <summary>The series of a chart, by index or by name. A series added without a name is named
    ''' Series1, Series2, ... in order.</summary>
    Public Class SeriesCollection
        Inherits Collection(Of Series)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Series
            Get
                For Each s As Series In Me
                    If s.Name = name Then Return s
                Next
                Throw New ArgumentException("A chart element with the name '" & name & "' could not be found in the 'SeriesCollection'.")
            End Get
        End Property

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Series)
            If item Is Nothing Then Throw New ArgumentNullException("item")
            If String.IsNullOrEmpty(item.Name) Then
                Dim n As Integer = 1
                Do While Contains("Series" & n)
                    n += 1
                Loop
                item.Name = "Series" & n
            End If
            MyBase.InsertItem(index, item)
        End Sub

        Private Overloads Function Contains(ByVal name As String) As Boolean
            For Each s As Series In Me
                If s.Name = name Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>One point: an x value (its label as given) and its y values.</summary>
    Public Class DataPoint
        Private _yValues As Double() = New Double() {0}

        Public Sub New()
        End Sub

        ''' <summary>The x value as text, as it is rendered: a string x as given, a number in the
        ''' invariant culture.</summary>
        Friend Property XLabel As String = ""

        Public Property ToolTip As String = ""

        Public Property YValues As Double()
            Get
                Return _yValues
            End Get
            Set(ByVal value As Double())
                _yValues = If(value, New Double() {0})
            End Set
        End Property

        ''' <summary>Sets the y values. Numbers and numeric text are taken as they are; DBNull and
        ''' Nothing count as 0.</summary>
        Public Sub SetValueY(ByVal ParamArray yValue As Object())
            If yValue Is Nothing OrElse yValue.Length = 0 Then Throw New ArgumentNullException("yValue")
            Dim values(yValue.Length - 1) As Double
            For i As Integer = 0 To yValue.Length - 1
                values(i) = ToDouble(yValue(i))
            Next
            _yValues = values
        End Sub

        Friend Shared Function ToDouble(ByVal value As Object) As Double
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return 0
            If TypeOf value Is DateTime Then Return CDate(value).ToOADate()
            If TypeOf value Is String Then Return Double.Parse(CStr(value), CultureInfo.CurrentCulture)
            Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function ToLabel(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            If TypeOf value Is IFormattable AndAlso Not TypeOf value Is DateTime Then
                Return CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            End If
            Return value.ToString()
        End Function

        Friend Function SaveState() As Object()
            Dim ys(_yValues.Length - 1) As Object
            For i As Integer = 0 To _yValues.Length - 1
                ys(i) = _yValues(i)
            Next
            Return New Object() {XLabel, ToolTip, ys}
        End Function

        Friend Shared Function FromState(ByVal values As Object()) As DataPoint
            Dim p As New DataPoint()
            p.XLabel = CStr(values(0))
            p.ToolTip = CStr(values(1))
            Dim ys As Object() = CType(values(2), Object())
            Dim y(ys.Length - 1) As Double
            For i As Integer = 0 To ys.Length - 1
                y(i) = CDbl(ys(i))
            Next
            p._yValues = y
            Return p
        End Function
    End Class

    ''' <summary>The points of a series, in the order they were added.</summary>
    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)

        ''' <summary>Adds a point with this x and these y values; returns its index.</summary>
        Public Function AddXY(ByVal xValue As Object, ByVal ParamArray yValue As Object()) As Integer
            Dim p As New DataPoint()
            p.XLabel = DataPoint.ToLabel(xValue)
            If yValue IsNot Nothing AndAlso yValue.Length > 0 Then p.SetValueY(yValue)
            Add(p)
            Return Count - 1
        End Function

        ''' <summary>
        ''' Replaces the points with one point per item: x from the field xField of the x source, y
        ''' from the fields yFields (comma-separated) of the y source. Items are data records (a data
        ''' reader), DataRowViews or DataRows. When both sources are the same object (one data
        ''' reader) it is read once, both fields from each record.
        ''' </summary>
        Public Sub DataBindXY(ByVal xValue As IEnumerable, ByVal xField As String, ByVal yValue As IEnumerable, ByVal yFields As String)
            If xValue Is Nothing Then Throw New ArgumentNullException("xValue")
            If yValue Is Nothing Then Throw New ArgumentNullException("yValue")
            Dim fields As String() = If(yFields, "").Split(","c)
            Clear()
            If xValue Is yValue Then
                For Each item As Object In xValue
                    AddFromItems(item, xField, item, fields)
                Next
            Else
                Dim xs As New ArrayList()
                For Each item As Object In xValue
                    xs.Add(item)
                Next
                Dim i As Integer = 0
                For Each item As Object In yValue
                    If i >= xs.Count Then Exit For
                    AddFromItems(xs(i), xField, item, fields)
                    i += 1
                Next
            End If
        End Sub

        Private Sub AddFromItems(ByVal xItem As Object, ByVal xField As String, ByVal yItem As Object, ByVal yFields As String())
            Dim ys(yFields.Length - 1) As Object
            For i As Integer = 0 To yFields.Length - 1
                ys(i) = FieldValue(yItem, yFields(i).Trim())
            Next
            AddXY(FieldValue(xItem, xField), ys)
        End Sub

        Private Shared Function FieldValue(ByVal item As Object, ByVal field As String) As Object
            If String.IsNullOrEmpty(field) Then Return item
            If TypeOf item Is IDataRecord Then Return CType(item, IDataRecord)(field)
            If TypeOf item Is DataRowView Then Return CType(item, DataRowView)(field)
            If TypeOf item Is DataRow Then Return CType(item, DataRow)(field)
            Throw New ArgumentException("The data source item has no field '" & field & "'.")
        End Function
    End Class

End Namespace
