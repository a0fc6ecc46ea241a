Namespace ArchiOffice

''' <summary>
''' The firm's settings row (ol_client): the employee efficiency control hours and threshold.
''' </summary>
Public Class ol_client

    ''' <summary>The weekly hours an employee's efficiency is measured against.</summary>
    Public Property eff_control_hrs As Double
    ''' <summary>The efficiency below which an employee is marked (0.8 for 80%).</summary>
    Public Property eff_threshold As Double
    ''' <summary>Columns to clear (write as NULL) instead of writing their field.</summary>
    Public Property ParamList As ArrayList

    ''' <summary>
    ''' Writes eff_control_hrs and eff_threshold to the row pu_Id, NULL for the columns ParamList
    ''' names. Returns whether the row was written.
    ''' </summary>
    Public Function Update_ol_Client(ByVal pu_Id As Guid) As Boolean
        Dim lo_Sql As New SQLNative
        Try
            lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, pu_Id)
            lo_Sql.AddParameter("@eff_control_hrs", SqlDbType.Float, If(lf_Cleared("eff_control_hrs"), CObj(DBNull.Value), eff_control_hrs))
            lo_Sql.AddParameter("@eff_threshold", SqlDbType.Float, If(lf_Cleared("eff_threshold"), CObj(DBNull.Value), eff_threshold))
            Return lo_Sql.ExecuteSql("UPDATE ol_client SET eff_control_hrs = @eff_control_hrs, eff_threshold = @eff_threshold WHERE id = @id", True) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function lf_Cleared(ByVal ps_Column As String) As Boolean
        If ParamList Is Nothing Then Return False
        For Each lo_Name As Object In ParamList
            If String.Equals(CStr(lo_Name), ps_Column, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

End Class

End Namespace
