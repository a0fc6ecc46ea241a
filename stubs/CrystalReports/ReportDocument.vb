' Plain stand-in for the report document of Crystal Reports (CrystalDecisions.CrystalReports.Engine);
' it is not the real library. Only the members the web application uses. It does not read report
' designs and does not talk to a database: a report is its file (which must exist), the data source
' handed to SetDataSource, its formula fields and its record selection formula.
'
' The report file is a placeholder. Any file is accepted; a text file may declare, one a line:
'   @Name=text       a formula field and its text ("@Name" alone: empty text)
'   selection=...    the report's own record selection formula
' Other lines are ignored. A formula field that is not declared is made when it is first named
' (DataDefinition.FormulaFields("Name")), so the values the callers hand in are kept and shown.
'
' The rows of the report are those of the data source (a DataView as filtered and sorted, the rows
' of a DataTable, or the first table of a DataSet) that the record selection formula selects (see
' SelectionFormula.vb). The group selection formula is kept and not applied. Logon, sections, print
' options and VerifyDatabase are kept or do nothing. ExportToDisk and Export write plain text, not
' the named format: see ExportToDisk.

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Implements IDisposable

        Private _filePath As String = ""
        Private _loaded As Boolean
        Private _dataSource As Object
        Private _dataDefinition As New DataDefinition()
        Private ReadOnly _reportDefinition As New ReportDefinition()
        Private ReadOnly _database As New Database()
        Private ReadOnly _printOptions As New PrintOptions()

        Public Sub New()
        End Sub

        ''' <summary>Loads the report file. A file that does not exist throws.</summary>
        Public Sub Load(ByVal filename As String)
            If String.IsNullOrEmpty(filename) OrElse Not File.Exists(filename) Then
                Throw New FileNotFoundException("Load report failed: the report file does not exist.", filename)
            End If
            _filePath = filename
            _dataSource = Nothing
            _database.Tables.SetTables(Nothing)
            _dataDefinition = New DataDefinition()
            ReadPlaceholder(filename)
            _loaded = True
        End Sub

        Private Sub ReadPlaceholder(ByVal filename As String)
            Dim bytes As Byte() = File.ReadAllBytes(filename)
            If Array.IndexOf(bytes, CByte(0)) >= 0 Then Return
            For Each rawLine As String In Encoding.UTF8.GetString(bytes).Split(New Char() {ChrW(10)})
                Dim line As String = rawLine.Trim()
                If line.StartsWith("@", StringComparison.Ordinal) AndAlso line.Length > 1 Then
                    Dim eq As Integer = line.IndexOf("="c)
                    Dim name As String = If(eq < 0, line.Substring(1), line.Substring(1, eq - 1)).Trim()
                    If name.Length > 0 Then _dataDefinition.FormulaFields(name).Text = If(eq < 0, "", line.Substring(eq + 1).Trim())
                ElseIf line.StartsWith("selection=", StringComparison.OrdinalIgnoreCase) Then
                    _dataDefinition.RecordSelectionFormula = line.Substring("selection=".Length).Trim()
                End If
            Next
        End Sub

        ''' <summary>The path given to Load ("" before).</summary>
        Public ReadOnly Property FilePath As String
            Get
                Return _filePath
            End Get
        End Property

        ''' <summary>The report itself while it is loaded and not closed; Nothing otherwise.</summary>
        Public ReadOnly Property ReportSource As Object
            Get
                If _loaded Then Return Me
                Return Nothing
            End Get
        End Property

        ''' <summary>Takes a DataSet, a DataTable or a DataView; each of its tables becomes a table of
        ''' Database.Tables.</summary>
        Public Sub SetDataSource(ByVal dataSource As Object)
            Dim tables As New List(Of DataTable)
            If TypeOf dataSource Is DataSet Then
                For Each t As DataTable In CType(dataSource, DataSet).Tables
                    tables.Add(t)
                Next
            ElseIf TypeOf dataSource Is DataTable Then
                tables.Add(CType(dataSource, DataTable))
            ElseIf TypeOf dataSource Is DataView Then
                tables.Add(CType(dataSource, DataView).Table)
            Else
                Throw New ArgumentException("The data source must be a DataSet, a DataTable or a DataView.", "dataSource")
            End If
            _dataSource = dataSource
            _database.Tables.SetTables(tables)
        End Sub

        Public Property RecordSelectionFormula As String
            Get
                Return _dataDefinition.RecordSelectionFormula
            End Get
            Set(ByVal value As String)
                _dataDefinition.RecordSelectionFormula = value
            End Set
        End Property

        Public ReadOnly Property DataDefinition As DataDefinition
            Get
                Return _dataDefinition
            End Get
        End Property

        Public ReadOnly Property ReportDefinition As ReportDefinition
            Get
                Return _reportDefinition
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property PrintOptions As PrintOptions
            Get
                Return _printOptions
            End Get
        End Property

        ''' <summary>Does nothing: the stand-in has no database to verify against.</summary>
        Public Sub VerifyDatabase()
        End Sub

        ''' <summary>
        ''' Writes the report to the file as plain UTF-8 text, whatever the format: for
        ''' CharacterSeparatedValues the selected rows as CSV (a header line of column names, then one
        ''' line per row); for the other formats (PDF, RTF, Excel record) a line with the report's
        ''' title, one line "name: value" per formula field, an empty line, then the same CSV.
        ''' </summary>
        Public Sub ExportToDisk(ByVal formatType As ExportFormatType, ByVal fileName As String)
            Dim columns As DataColumn() = Nothing
            Dim rows As List(Of DataRow) = SelectedRows(columns)
            Dim sb As New StringBuilder()
            If formatType <> ExportFormatType.CharacterSeparatedValues Then
                sb.Append(Title).Append(vbCrLf)
                For Each f As FormulaFieldDefinition In _dataDefinition.FormulaFields
                    sb.Append(f.Name).Append(": ").Append(f.DisplayText).Append(vbCrLf)
                Next
                sb.Append(vbCrLf)
            End If
            sb.Append(String.Join(",", Array.ConvertAll(columns, Function(c) Csv(c.ColumnName)))).Append(vbCrLf)
            For Each r As DataRow In rows
                sb.Append(String.Join(",", Array.ConvertAll(columns, Function(c) Csv(CellText(r(c)))))).Append(vbCrLf)
            Next
            File.WriteAllText(fileName, sb.ToString(), New UTF8Encoding(False))
        End Sub

        ''' <summary>Exports to the disk file named in the options (the only destination supported).</summary>
        Public Sub Export(ByVal options As ExportOptions)
            Dim disk As DiskFileDestinationOptions = TryCast(options.ExportDestinationOptions, DiskFileDestinationOptions)
            If options.ExportDestinationType <> ExportDestinationType.DiskFile OrElse disk Is Nothing Then
                Throw New NotSupportedException("Only export to a disk file is supported.")
            End If
            ExportToDisk(options.ExportFormatType, disk.DiskFileName)
        End Sub

        ''' <summary>Unloads the report: its data source goes and ReportSource becomes Nothing.</summary>
        Public Sub Close()
            _loaded = False
            _dataSource = Nothing
            _database.Tables.SetTables(Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

#Region "For the viewer and the export"

        Friend ReadOnly Property IsLoaded As Boolean
            Get
                Return _loaded
            End Get
        End Property

        ''' <summary>The report file's name without its folder and extension.</summary>
        Friend ReadOnly Property Title As String
            Get
                Dim name As String = _filePath.Substring(_filePath.LastIndexOfAny(New Char() {"/"c, "\"c}) + 1)
                Dim dot As Integer = name.LastIndexOf("."c)
                Return If(dot > 0, name.Substring(0, dot), name)
            End Get
        End Property

        ''' <summary>The rows the record selection formula selects, with the columns of their table.
        ''' No data source: no columns and no rows. A closed report throws.</summary>
        Friend Function SelectedRows(ByRef columns As DataColumn()) As List(Of DataRow)
            If Not _loaded Then Throw New InvalidOperationException("The report is not loaded.")
            Dim rows As New List(Of DataRow)
            Dim table As DataTable = Nothing
            If TypeOf _dataSource Is DataView Then
                table = CType(_dataSource, DataView).Table
                For Each v As DataRowView In CType(_dataSource, DataView)
                    rows.Add(v.Row)
                Next
            Else
                If TypeOf _dataSource Is DataTable Then table = CType(_dataSource, DataTable)
                If TypeOf _dataSource Is DataSet AndAlso CType(_dataSource, DataSet).Tables.Count > 0 Then table = CType(_dataSource, DataSet).Tables(0)
                If table IsNot Nothing Then
                    For Each r As DataRow In table.Rows
                        If r.RowState <> DataRowState.Deleted Then rows.Add(r)
                    Next
                End If
            End If
            columns = New DataColumn() {}
            If table IsNot Nothing Then
                ReDim columns(table.Columns.Count - 1)
                table.Columns.CopyTo(columns, 0)
            End If
            Dim formula As SelectionFormula = SelectionFormula.Parse(RecordSelectionFormula)
            If formula Is Nothing Then Return rows
            Return rows.FindAll(Function(r) formula.Matches(r))
        End Function

        Friend Shared Function CellText(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function

        Private Shared Function Csv(ByVal text As String) As String
            If text.IndexOfAny(New Char() {","c, """"c, ChrW(13), ChrW(10)}) < 0 Then Return text
            Return """" & text.Replace("""", """""") & """"
        End Function

#End Region

    End Class

    ''' <summary>The formulas of a report: its formula fields and its selection formulas.</summary>
    Public Class DataDefinition
        Private ReadOnly _formulaFields As New FormulaFieldDefinitions()

        Friend Sub New()
        End Sub

        Public ReadOnly Property FormulaFields As FormulaFieldDefinitions
            Get
                Return _formulaFields
            End Get
        End Property

        Public Property RecordSelectionFormula As String = ""

        ''' <summary>Kept and not applied.</summary>
        Public Property GroupSelectionFormula As String = ""
    End Class

    Public Class FieldDefinition
        Private ReadOnly _name As String

        Friend Sub New(ByVal name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
    End Class

    Public Class FormulaFieldDefinition
        Inherits FieldDefinition

        Friend Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>The formula's text as the caller wrote it, for example """abc""" or 5.</summary>
        Public Property Text As String = ""

        ''' <summary>The text as the viewer shows it: a single quoted text without its quotes,
        ''' anything else as written.</summary>
        Friend ReadOnly Property DisplayText As String
            Get
                Dim t As String = If(Text, "").Trim()
                For Each q As String In New String() {"""", "'"}
                    If t.Length >= 2 AndAlso t.StartsWith(q, StringComparison.Ordinal) AndAlso t.EndsWith(q, StringComparison.Ordinal) Then
                        Dim inner As String = t.Substring(1, t.Length - 2)
                        If Not inner.Replace(q & q, "").Contains(q) Then Return inner.Replace(q & q, q)
                    End If
                Next
                Return If(Text, "")
            End Get
        End Property
    End Class

    ''' <summary>The formula fields by index or by name (without regard to case). Naming a field the
    ''' report does not have adds it.</summary>
    Public Class FormulaFieldDefinitions
        Inherits ReadOnlyCollection(Of FormulaFieldDefinition)

        Friend Sub New()
            MyBase.New(New List(Of FormulaFieldDefinition))
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal fieldName As String) As FormulaFieldDefinition
            Get
                If String.IsNullOrEmpty(fieldName) Then Throw New ArgumentException("A formula field name is required.", "fieldName")
                For Each f As FormulaFieldDefinition In Me
                    If String.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase) Then Return f
                Next
                Dim added As New FormulaFieldDefinition(fieldName)
                Items.Add(added)
                Return added
            End Get
        End Property
    End Class

    ''' <summary>The report's layout: a placeholder report has no sections.</summary>
    Public Class ReportDefinition
        Private ReadOnly _sections As New Sections()

        Friend Sub New()
        End Sub

        Public ReadOnly Property Sections As Sections
            Get
                Return _sections
            End Get
        End Property
    End Class

    Public Class Sections
        Inherits ReadOnlyCollection(Of Section)

        Friend Sub New()
            MyBase.New(New List(Of Section))
        End Sub
    End Class

    Public Class Section
        Private ReadOnly _reportObjects As New ReportObjects()

        Friend Sub New()
        End Sub

        Public ReadOnly Property ReportObjects As ReportObjects
            Get
                Return _reportObjects
            End Get
        End Property
    End Class

    Public Class ReportObjects
        Inherits ReadOnlyCollection(Of ReportObject)

        Friend Sub New()
            MyBase.New(New List(Of ReportObject))
        End Sub
    End Class

    Public MustInherit Class ReportObject
        Friend Sub New()
        End Sub

        Public MustOverride ReadOnly Property Kind As ReportObjectKind
    End Class

    Public Class SubreportObject
        Inherits ReportObject

        Friend Sub New()
        End Sub

        Public Overrides ReadOnly Property Kind As ReportObjectKind
            Get
                Return ReportObjectKind.SubreportObject
            End Get
        End Property

        Public ReadOnly Property SubreportName As String = ""

        Public Function OpenSubreport(ByVal subreportName As String) As ReportDocument
            Throw New NotSupportedException("A placeholder report has no subreports.")
        End Function
    End Class

    ''' <summary>The report's tables: one for each table of the data source.</summary>
    Public Class Database
        Private ReadOnly _tables As New Tables()

        Friend Sub New()
        End Sub

        Public ReadOnly Property Tables As Tables
            Get
                Return _tables
            End Get
        End Property
    End Class

    Public Class Tables
        Inherits ReadOnlyCollection(Of Table)

        Friend Sub New()
            MyBase.New(New List(Of Table))
        End Sub

        Friend Sub SetTables(ByVal tables As IEnumerable(Of DataTable))
            Items.Clear()
            If tables Is Nothing Then Return
            For Each t As DataTable In tables
                Items.Add(New Table())
            Next
        End Sub
    End Class

    Public Class Table
        Friend Sub New()
        End Sub

        ''' <summary>Kept and not used: the rows come from the data source.</summary>
        Friend Property LogOnInfo As TableLogOnInfo

        Public Sub ApplyLogOnInfo(ByVal logOnInfo As TableLogOnInfo)
            Me.LogOnInfo = logOnInfo
        End Sub
    End Class

    ''' <summary>Paper and margins: kept, not applied.</summary>
    Public Class PrintOptions
        Private _pageMargins As PageMargins = New PageMargins With {.leftMargin = 360, .topMargin = 360, .rightMargin = 360, .bottomMargin = 360}

        Friend Sub New()
        End Sub

        Public Property PaperSize As PaperSize = PaperSize.PaperLetter
        Public Property PaperOrientation As PaperOrientation = PaperOrientation.Portrait

        Public ReadOnly Property PageMargins As PageMargins
            Get
                Return _pageMargins
            End Get
        End Property

        Public Sub ApplyPageMargins(ByVal margins As PageMargins)
            _pageMargins = margins
        End Sub
    End Class

End Namespace
