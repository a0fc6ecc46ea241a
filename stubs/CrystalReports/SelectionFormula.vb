' Part of the plain stand-in for Crystal Reports (not the real library): the record selection
' formula, read for the forms the web application writes and applied to the rows of the data source.
'
' Forms read (keywords in any case, any nesting of parentheses):
'   {Table.field} = 'text'            also "text", numbers, and the operators <> < <= > >=
'   {Table.field} >= Date(y, m, d)    also DateTime(y, m, d, h, mi, s)
'   {Table.field} IN [1, 2, 'x']
'   a AND b, a OR b, NOT a, (a)
' The table part of a field is not used: a field names a column of the data source's table (the
' column names are matched without regard to case). A field the table does not have is an error,
' as in the real engine ("This field name is not known"). Comparison: an empty value (DBNull)
' never matches; against a Date(...) the date part of a date-time column is compared; numbers as
' numbers; everything else as text without regard to case (so a uniqueidentifier column matches
' its text in either case).

Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Text

Namespace CrystalDecisions.CrystalReports.Engine

    Friend NotInheritable Class SelectionFormula

        Private MustInherit Class Node
            Public MustOverride Function Matches(ByVal row As DataRow) As Boolean
        End Class

        Private NotInheritable Class AndNode
            Inherits Node
            Public Left, Right As Node
            Public Overrides Function Matches(ByVal row As DataRow) As Boolean
                Return Left.Matches(row) AndAlso Right.Matches(row)
            End Function
        End Class

        Private NotInheritable Class OrNode
            Inherits Node
            Public Left, Right As Node
            Public Overrides Function Matches(ByVal row As DataRow) As Boolean
                Return Left.Matches(row) OrElse Right.Matches(row)
            End Function
        End Class

        Private NotInheritable Class NotNode
            Inherits Node
            Public Inner As Node
            Public Overrides Function Matches(ByVal row As DataRow) As Boolean
                Return Not Inner.Matches(row)
            End Function
        End Class

        ''' <summary>A field, a text, a number or a date.</summary>
        Private NotInheritable Class Operand
            Public Field As String          ' the column name, or Nothing for a literal
            Public FieldText As String      ' the field as written, for messages
            Public Value As Object          ' String, Decimal or DateTime
            Public DateOnly As Boolean      ' a Date(...) literal

            Public Function Resolve(ByVal row As DataRow) As Object
                If Field Is Nothing Then Return Value
                If Not row.Table.Columns.Contains(Field) Then
                    Throw New InvalidOperationException("This field name is not known: " & FieldText)
                End If
                Return row(Field)
            End Function
        End Class

        Private NotInheritable Class CompareNode
            Inherits Node
            Public Left, Right As Operand
            Public Op As String
            Public Overrides Function Matches(ByVal row As DataRow) As Boolean
                Dim c As Integer? = Compare(Left.Resolve(row), Left.DateOnly, Right.Resolve(row), Right.DateOnly)
                If Not c.HasValue Then Return False
                Select Case Op
                    Case "=" : Return c.Value = 0
                    Case "<>" : Return c.Value <> 0
                    Case "<" : Return c.Value < 0
                    Case "<=" : Return c.Value <= 0
                    Case ">" : Return c.Value > 0
                    Case Else : Return c.Value >= 0
                End Select
            End Function
        End Class

        Private NotInheritable Class InNode
            Inherits Node
            Public Left As Operand
            Public Items As New List(Of Operand)
            Public Overrides Function Matches(ByVal row As DataRow) As Boolean
                Dim v As Object = Left.Resolve(row)
                For Each item As Operand In Items
                    Dim c As Integer? = Compare(v, Left.DateOnly, item.Resolve(row), item.DateOnly)
                    If c.HasValue AndAlso c.Value = 0 Then Return True
                Next
                Return False
            End Function
        End Class

        Private ReadOnly _root As Node

        Private Sub New(ByVal root As Node)
            _root = root
        End Sub

        ''' <summary>The formula read, or Nothing for an empty formula (every row is selected).</summary>
        Public Shared Function Parse(ByVal formula As String) As SelectionFormula
            If formula Is Nothing Then Return Nothing
            Dim text As String = formula.Replace(ChrW(0), " ")
            If text.Trim().Length = 0 Then Return Nothing
            Dim p As New Parser(text)
            Dim root As Node = p.ParseOr()
            p.ExpectEnd()
            Return New SelectionFormula(root)
        End Function

        Public Function Matches(ByVal row As DataRow) As Boolean
            Return _root.Matches(row)
        End Function

#Region "Comparison"

        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            Return TypeOf v Is Byte OrElse TypeOf v Is SByte OrElse TypeOf v Is Short OrElse TypeOf v Is UShort OrElse
                   TypeOf v Is Integer OrElse TypeOf v Is UInteger OrElse TypeOf v Is Long OrElse TypeOf v Is ULong OrElse
                   TypeOf v Is Single OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal
        End Function

        Private Shared Function Compare(ByVal a As Object, ByVal aDateOnly As Boolean, ByVal b As Object, ByVal bDateOnly As Boolean) As Integer?
            If a Is Nothing OrElse TypeOf a Is DBNull OrElse b Is Nothing OrElse TypeOf b Is DBNull Then Return Nothing
            If TypeOf a Is DateTime OrElse TypeOf b Is DateTime Then
                Dim da, db As DateTime
                If Not ToDate(a, da) OrElse Not ToDate(b, db) Then Return Nothing
                If aDateOnly OrElse bDateOnly Then
                    da = da.Date
                    db = db.Date
                End If
                Return da.CompareTo(db)
            End If
            If IsNumber(a) OrElse IsNumber(b) Then
                Dim na, nb As Double
                If ToNumber(a, na) AndAlso ToNumber(b, nb) Then Return na.CompareTo(nb)
            End If
            Return String.Compare(Text(a), Text(b), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function Text(ByVal v As Object) As String
            If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

        Private Shared Function ToDate(ByVal v As Object, ByRef result As DateTime) As Boolean
            If TypeOf v Is DateTime Then
                result = CDate(v)
                Return True
            End If
            Return DateTime.TryParse(v.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.None, result)
        End Function

        Private Shared Function ToNumber(ByVal v As Object, ByRef result As Double) As Boolean
            If IsNumber(v) Then
                result = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Return True
            End If
            If TypeOf v Is Boolean Then
                result = If(CBool(v), 1, 0)
                Return True
            End If
            Return Double.TryParse(v.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, result)
        End Function

#End Region

#Region "Reading"

        Private NotInheritable Class Parser
            Private ReadOnly _s As String
            Private _i As Integer

            Public Sub New(ByVal s As String)
                _s = s
            End Sub

            Private Function Fail(ByVal what As String) As Exception
                Return New FormatException("Error in the record selection formula at position " & (_i + 1) & ": " & what & ". Formula: " & _s)
            End Function

            Private Sub SkipSpace()
                Do While _i < _s.Length AndAlso Char.IsWhiteSpace(_s(_i))
                    _i += 1
                Loop
            End Sub

            Private Function Peek(ByVal token As String) As Boolean
                SkipSpace()
                Return String.Compare(_s, _i, token, 0, token.Length, StringComparison.Ordinal) = 0
            End Function

            ''' <summary>A keyword (AND, OR, NOT, IN) in any case, followed by a non-letter.</summary>
            Private Function TakeWord(ByVal word As String) As Boolean
                SkipSpace()
                If _i + word.Length > _s.Length Then Return False
                If String.Compare(_s, _i, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
                Dim after As Integer = _i + word.Length
                If after < _s.Length AndAlso (Char.IsLetterOrDigit(_s(after)) OrElse _s(after) = "_"c) Then Return False
                _i = after
                Return True
            End Function

            Private Function Take(ByVal token As String) As Boolean
                If Not Peek(token) Then Return False
                _i += token.Length
                Return True
            End Function

            Private Sub Expect(ByVal token As String)
                If Not Take(token) Then Throw Fail("'" & token & "' expected")
            End Sub

            Public Sub ExpectEnd()
                SkipSpace()
                If _i < _s.Length Then Throw Fail("unexpected text")
            End Sub

            Public Function ParseOr() As Node
                Dim left As Node = ParseAnd()
                Do While TakeWord("OR")
                    left = New OrNode With {.Left = left, .Right = ParseAnd()}
                Loop
                Return left
            End Function

            Private Function ParseAnd() As Node
                Dim left As Node = ParseUnary()
                Do While TakeWord("AND")
                    left = New AndNode With {.Left = left, .Right = ParseUnary()}
                Loop
                Return left
            End Function

            Private Function ParseUnary() As Node
                If TakeWord("NOT") Then Return New NotNode With {.Inner = ParseUnary()}
                If Take("(") Then
                    Dim inner As Node = ParseOr()
                    Expect(")")
                    Return inner
                End If
                Return ParseComparison()
            End Function

            Private Function ParseComparison() As Node
                Dim left As Operand = ParseOperand()
                If TakeWord("IN") Then
                    Dim node As New InNode With {.Left = left}
                    Expect("[")
                    If Not Take("]") Then
                        Do
                            node.Items.Add(ParseOperand())
                        Loop While Take(",")
                        Expect("]")
                    End If
                    Return node
                End If
                ' Only these six comparison operators are read. The Crystal Reports Like operator
                ' is not read, so a formula that uses it throws a FormatException in this stub.
                For Each op As String In New String() {"<>", "<=", ">=", "=", "<", ">"}
                    If Take(op) Then Return New CompareNode With {.Left = left, .Op = op, .Right = ParseOperand()}
                Next
                Throw Fail("a comparison operator expected")
            End Function

            Private Function ParseOperand() As Operand
                SkipSpace()
                If _i >= _s.Length Then Throw Fail("a value expected")
                Dim c As Char = _s(_i)
                If c = "{"c Then
                    Dim close As Integer = _s.IndexOf("}"c, _i)
                    If close < 0 Then Throw Fail("'}' expected")
                    Dim written As String = _s.Substring(_i, close - _i + 1)
                    Dim name As String = written.Substring(1, written.Length - 2).Trim()
                    _i = close + 1
                    Dim dot As Integer = name.LastIndexOf("."c)
                    If dot >= 0 Then name = name.Substring(dot + 1)
                    Return New Operand With {.Field = name.Trim(), .FieldText = written}
                End If
                If c = "'"c OrElse c = """"c Then Return New Operand With {.Value = ReadString(c)}
                If Char.IsDigit(c) OrElse c = "-"c OrElse c = "."c Then
                    Dim start As Integer = _i
                    _i += 1
                    Do While _i < _s.Length AndAlso (Char.IsDigit(_s(_i)) OrElse _s(_i) = "."c)
                        _i += 1
                    Loop
                    Dim number As Decimal
                    If Not Decimal.TryParse(_s.Substring(start, _i - start), NumberStyles.Number, CultureInfo.InvariantCulture, number) Then Throw Fail("a number expected")
                    Return New Operand With {.Value = number}
                End If
                If TakeWord("DateTime") Then
                    Dim parts As List(Of Integer) = ReadIntegers()
                    If parts.Count <> 3 AndAlso parts.Count <> 6 Then Throw Fail("DateTime(y, m, d, h, m, s) expected")
                    parts.AddRange(New Integer() {0, 0, 0})
                    Return New Operand With {.Value = New DateTime(parts(0), parts(1), parts(2), parts(3), parts(4), parts(5))}
                End If
                If TakeWord("Date") Then
                    Dim parts As List(Of Integer) = ReadIntegers()
                    If parts.Count <> 3 Then Throw Fail("Date(y, m, d) expected")
                    Return New Operand With {.Value = New DateTime(parts(0), parts(1), parts(2)), .DateOnly = True}
                End If
                ' Like the Crystal Reports formula language, this stub reads Date and DateTime
                ' calls, but it reads no other call, such as IsNull({Table.field}), which the
                ' formula language accepts; such a formula throws a FormatException here.
                Throw Fail("a field, a text, a number or a date expected")
            End Function

            Private Function ReadString(ByVal quote As Char) As String
                Dim sb As New StringBuilder()
                _i += 1
                Do
                    If _i >= _s.Length Then Throw Fail("end of text expected")
                    If _s(_i) = quote Then
                        If _i + 1 < _s.Length AndAlso _s(_i + 1) = quote Then
                            sb.Append(quote)
                            _i += 2
                        Else
                            _i += 1
                            Return sb.ToString()
                        End If
                    Else
                        sb.Append(_s(_i))
                        _i += 1
                    End If
                Loop
            End Function

            Private Function ReadIntegers() As List(Of Integer)
                Dim parts As New List(Of Integer)
                Expect("(")
                Do
                    Dim v As Operand = ParseOperand()
                    If Not TypeOf v.Value Is Decimal Then Throw Fail("a number expected")
                    parts.Add(CInt(v.Value))
                Loop While Take(",")
                Expect(")")
                Return parts
            End Function
        End Class

#End Region

    End Class

End Namespace
