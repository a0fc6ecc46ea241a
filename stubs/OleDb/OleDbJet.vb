' STAND-IN, not the real OLE DB provider: Mono throws NotImplementedException for System.Data.OleDb.
' Compiled as source into the web application (a type in the project's own sources wins over
' Mono's). Only the Jet part the web application uses is here:
' Provider=Microsoft.Jet.OLEDB.4.0;Data Source=<file> opens the MasterDB.cdb data file, a DataSet
' XML file with its schema (as DataSet.WriteXml(path, XmlWriteMode.WriteSchema) writes it), and
' the adapter answers SELECT * FROM <table> [WHERE <filter>] from it (the filter as
' DataTable.Select reads it). The converter and the tool have the C# stand-in beside this file.
Option Strict On

Imports System.IO
Imports System.Text.RegularExpressions

Namespace System.Data.OleDb

    Public NotInheritable Class OleDbConnection
        Friend ReadOnly JetFile As String
        Friend JetData As DataSet

        Public Sub New(ByVal connectionString As String)
            Dim provider As String = "", source As String = ""
            For Each part As String In If(connectionString, "").Split(";"c)
                Dim eq As Integer = part.IndexOf("="c)
                If eq <= 0 Then Continue For
                Dim key As String = part.Substring(0, eq).Trim()
                If String.Equals(key, "Provider", StringComparison.OrdinalIgnoreCase) Then provider = part.Substring(eq + 1).Trim()
                If String.Equals(key, "Data Source", StringComparison.OrdinalIgnoreCase) Then source = part.Substring(eq + 1).Trim()
            Next
            If Not provider.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("The '" & provider & "' provider is not registered on the local machine.")
            End If
            ' The code builds Windows paths ("<dir>\Setting\MasterDB.cdb"); here '\' is '/'.
            If Path.DirectorySeparatorChar = "/"c AndAlso Not File.Exists(source) Then source = source.Replace("\"c, "/"c)
            JetFile = source
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(JetData Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Open()
            If Not File.Exists(JetFile) Then Throw New FileNotFoundException("Could not find file '" & JetFile & "'.", JetFile)
            Dim ds As New DataSet()
            ds.ReadXml(JetFile, XmlReadMode.ReadSchema)
            JetData = ds
        End Sub

        Public Sub Close()
            JetData = Nothing
        End Sub
    End Class

    Public NotInheritable Class OleDbDataAdapter
        Private ReadOnly _sql As String
        Private ReadOnly _connection As OleDbConnection

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            _sql = selectCommandText
            _connection = selectConnection
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return FillJet(dataTable)
        End Function

        Private Shared ReadOnly JetSelect As New Regex(
            "^\s*SELECT\s+\*\s+FROM\s+\[?(?<table>[^\]\s;]+)\]?(\s+WHERE\s+(?<where>.*?))?\s*;?\s*$",
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Private Function FillJet(ByVal target As DataTable) As Integer
            Dim cn As OleDbConnection = _connection
            If cn Is Nothing OrElse cn.JetData Is Nothing Then Throw New InvalidOperationException("Fill: the connection is not open.")
            Dim m As Match = JetSelect.Match(If(_sql, ""))
            If Not m.Success Then Throw New NotSupportedException("The Jet data file stand-in answers only SELECT * FROM <table> [WHERE ...]: " & _sql)
            Dim table As String = m.Groups("table").Value
            If Not cn.JetData.Tables.Contains(table) Then Throw New InvalidOperationException("The Microsoft Jet database engine cannot find the input table or query '" & table & "'.")
            Dim src As DataTable = cn.JetData.Tables(table)
            Dim rows As DataRow() = If(m.Groups("where").Success, src.Select(m.Groups("where").Value), src.Select())

            If target.Columns.Count = 0 Then
                For Each c As DataColumn In src.Columns
                    target.Columns.Add(c.ColumnName, c.DataType)
                Next
            End If
            target.BeginLoadData()
            For Each row As DataRow In rows
                Dim values(target.Columns.Count - 1) As Object
                For c As Integer = 0 To values.Length - 1
                    Dim name As String = target.Columns(c).ColumnName
                    values(c) = If(src.Columns.Contains(name), row(name), DBNull.Value)
                Next
                target.LoadDataRow(values, True)
            Next
            target.EndLoadData()
            Return rows.Length
        End Function
    End Class

End Namespace
