Namespace ArchiOffice

''' <summary>
''' A document (a document row); here its "use" flag, which marks a project photo for use.
''' </summary>
Public Class Document

    Public Property document_id As Guid
    ''' <summary>1: the document is used; 0: it is not.</summary>
    Public Property flag_use As Integer

    ''' <summary>Writes flag_use to the document pu_Id. Returns whether the row was written.</summary>
    Public Function Update_document(ByVal pu_Id As Guid) As Boolean
        Dim lo_Sql As New SQLNative
        Try
            lo_Sql.AddParameter("@document_id", SqlDbType.UniqueIdentifier, pu_Id)
            lo_Sql.AddParameter("@flag_use", SqlDbType.Int, flag_use)
            Return lo_Sql.ExecuteSql("UPDATE document SET flag_use = @flag_use WHERE document_id = @document_id", True) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

End Namespace
