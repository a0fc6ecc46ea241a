' Lets rows of any DataRow subtype be compared by column values rather than references, by
' delegating to the framework's default row comparer.
Namespace ArchiOffice

    Public NotInheritable Class DataRowComparer(Of TDataRow As DataRow)
        Implements IEqualityComparer(Of TDataRow)

        Public Overloads Function Equals(leftRow As TDataRow, rightRow As TDataRow) As Boolean Implements IEqualityComparer(Of TDataRow).Equals
            Return System.Data.DataRowComparer.[Default].Equals(leftRow, rightRow)
        End Function

        ''' <summary>
        ''' Uses the same comparer as Equals, so rows that compare equal also hash alike.
        ''' </summary>
        Public Overloads Function GetHashCode(obj As TDataRow) As Integer Implements IEqualityComparer(Of TDataRow).GetHashCode
            Return System.Data.DataRowComparer.[Default].GetHashCode(obj)
        End Function

    End Class

End Namespace
