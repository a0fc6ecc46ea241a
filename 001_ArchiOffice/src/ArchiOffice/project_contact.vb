Namespace ArchiOffice

''' <summary>
''' A contact on a project's team (a project_contact row); here whether it is active on the team.
''' </summary>
Public Class project_contact

    Public Property project_contact_id As Guid
    ''' <summary>1: active on the team; 0: inactive.</summary>
    Public Property is_active As Short

    ''' <summary>Writes is_active to the row pu_Id. Returns whether the row was written.</summary>
    Public Function Update_project_contact(ByVal pu_Id As Guid) As Boolean
        Dim lo_Sql As New SQLNative
        Try
            lo_Sql.AddParameter("@project_contact_id", SqlDbType.UniqueIdentifier, pu_Id)
            lo_Sql.AddParameter("@is_active", SqlDbType.Int, CInt(is_active))
            Return lo_Sql.ExecuteSql("UPDATE project_contact SET is_active = @is_active WHERE project_contact_id = @project_contact_id", True) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

End Namespace
