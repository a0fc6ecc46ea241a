Imports System.Data.SqlClient

Namespace ArchiOffice

''' <summary>
''' An event (appointment, milestone or to-do) of the calendar: the fields that SaveRecord writes
''' to its event row, and the connection the event list's deletes run on.
''' </summary>
Public Class clsEvents

    Private Const gc_ConnectionKey As String = "clsEvents.Connection"

    Public Property flag_progress_done As Integer
    Public Property clc_eventstatus As String
    Public Property ProjectNumber As String
    Public Property ProjectName As String
    ''' <summary>Guid.Empty leaves the event's project as it is.</summary>
    Public Property ProjectID As Guid
    ''' <summary>Guid.Empty leaves the event's type as it is.</summary>
    Public Property Event_Type_ID As Guid

    ''' <summary>
    ''' Writes the fields to the event ps_EventId (the dashboard passes no ps_RecurrenceID): progress
    ''' (a done event gets today as its progress date, an open one none), status, project (id, number
    ''' and name) and type (id and name). Returns whether an event was written.
    ''' </summary>
    Public Function SaveRecord(ByVal ps_EventId As String, ByVal ps_RecurrenceID As String) As Boolean
        Dim lo_Sql As New SQLNative
        Dim ls_Sql As String
        Dim li_EventId As Integer
        Dim lu_User As Guid
        Try
            ls_Sql = "UPDATE event SET flag_progress_done = @flag_progress_done, clc_eventstatus = @clc_eventstatus, " &
                     "progress_done_date = @progress_done_date, modify_date = @modify_date"
            lo_Sql.AddParameter("@flag_progress_done", SqlDbType.Int, flag_progress_done)
            lo_Sql.AddParameter("@clc_eventstatus", SqlDbType.VarChar, clc_eventstatus)
            lo_Sql.AddParameter("@progress_done_date", SqlDbType.DateTime, If(flag_progress_done = 1, CObj(Date.Today), DBNull.Value))
            lo_Sql.AddParameter("@modify_date", SqlDbType.DateTime, Date.Now)
            If ProjectID <> Guid.Empty Then
                ls_Sql &= ", project_id = @project_id, clc_project_number = @clc_project_number, clc_project_name = @clc_project_name"
                lo_Sql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, ProjectID)
                lo_Sql.AddParameter("@clc_project_number", SqlDbType.VarChar, lf_CellText(ProjectNumber))
                lo_Sql.AddParameter("@clc_project_name", SqlDbType.VarChar, lf_CellText(ProjectName))
            End If
            If Event_Type_ID <> Guid.Empty Then
                ls_Sql &= ", event_type_id = @event_type_id, event_type = ISNULL((SELECT name FROM event_type WHERE event_type_id = @event_type_id), event_type)"
                lo_Sql.AddParameter("@event_type_id", SqlDbType.UniqueIdentifier, Event_Type_ID)
            End If
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing AndAlso
               HttpContext.Current.Session("gs_user_id") IsNot Nothing AndAlso Guid.TryParse(HttpContext.Current.Session("gs_user_id").ToString(), lu_User) Then
                ls_Sql &= ", modified_by_id = @modified_by_id"
                lo_Sql.AddParameter("@modified_by_id", SqlDbType.UniqueIdentifier, lu_User)
            End If

            If Integer.TryParse(If(ps_EventId, "").Trim(), li_EventId) Then
                ls_Sql &= " WHERE event_id = @event_id"
                lo_Sql.AddParameter("@event_id", SqlDbType.Int, li_EventId)
            Else
                Return False
            End If
            Return lo_Sql.ExecuteSql(ls_Sql, True) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The open connection of the current request for the event statements (one per request);
    ''' CloseConnection ends it.
    ''' </summary>
    Public Shared Function Connection() As SqlConnection
        Dim lo_Connection As SqlConnection = lf_Stored()
        If lo_Connection Is Nothing Then
            lo_Connection = New SqlConnection(SQLNative.ConnectionString)
            lp_Store(lo_Connection)
        End If
        If lo_Connection.State <> ConnectionState.Open Then
            If lo_Connection.State <> ConnectionState.Closed Then lo_Connection.Close()
            lo_Connection.Open()
        End If
        Return lo_Connection
    End Function

    ''' <summary>Closes po_Connection, or with Nothing the request's connection from Connection().</summary>
    Public Shared Sub CloseConnection(ByVal po_Connection As SqlConnection)
        Try
            If po_Connection Is Nothing OrElse po_Connection Is lf_Stored() Then
                If po_Connection Is Nothing Then po_Connection = lf_Stored()
                lp_Store(Nothing)
            End If
            If po_Connection IsNot Nothing Then po_Connection.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function lf_Stored() As SqlConnection
        Return TryCast(HttpContext.Current.Items(gc_ConnectionKey), SqlConnection)
    End Function

    Private Shared Sub lp_Store(ByVal po_Connection As SqlConnection)
        HttpContext.Current.Items(gc_ConnectionKey) = po_Connection
    End Sub

    ''' <summary>A grid cell's text as a value: entities decoded, an empty cell's "&amp;nbsp;" as "".</summary>
    Private Shared Function lf_CellText(ByVal ps_Text As String) As String
        Return HttpUtility.HtmlDecode(If(ps_Text, "")).Replace(ChrW(160), " ").Trim()
    End Function

End Class

End Namespace
