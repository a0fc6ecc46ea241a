' Handles sorting for six dashboard grids, keeping a per-grid, per-column sort direction in
' session, saving the chosen order as a per-user setting and reloading the matching grid with an
' "expression direction" string. lf_GetSortOrder reads that same setting back. The file also draws
' a horizontal rule on the AR chart after painting and quotes a row's first cell.
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Drawing
Imports System.Web

Namespace ArchiOffice
Partial Public Class Dashboard
    Inherits System.Web.UI.Page

    Public Sub sortGrid(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grid_Contacts.Sorting, grid_Appointments_Dashboard.Sorting, grid_TimeAndExpense_Dashboard.Sorting, grid_Projects.Sorting, grid_ToDo_Dashboard.Sorting, grid_project_performance.Sorting
        Try
            ' The session list is shared by every grid on the page, and each entry has the form
            ' "gridID:expression:direction".
            If Session("GridCollecton") Is Nothing Then
                Session("GridCollecton") = New List(Of String)()
            End If
            Dim myList As List(Of String) = DirectCast(Session("GridCollecton"), List(Of String))
            Dim sortOrder As String = "ASC"

            Dim IsExist As Boolean = False
            ' Example: with the entry "grid_Projects:Name:ASC", sorting on Name gives DESC, while
            ' sorting on City resets to ASC and stores "grid_Projects:City:ASC".
            For Each gridData As String In myList
                If sender.ID = gridData.Split(":"c)(0) Then
                    sortOrder = If(gridData.Split(":"c)(2) = "ASC", "DESC", "ASC")
                    If e.SortExpression <> gridData.Split(":"c)(1) Then
                        sortOrder = "ASC"
                    End If
                    myList(myList.IndexOf(gridData)) = sender.ID & ":" + e.SortExpression & ":" & sortOrder
                    IsExist = True
                    Exit For
                End If
            Next

            ' The key is the user ID joined to the grid ID, which is the same key lf_GetSortOrder
            ' reads.
            gf_WriteSettings("", Session("gs_user_ID").ToString & "_" & sender.ID, e.SortExpression + " " + sortOrder)

            If sender.ID = "grid_TimeAndExpense_Dashboard" Then
                fp_GetTimeExpenseSlips(False, e.SortExpression + " " + sortOrder)
            ElseIf sender.ID = "grid_Appointments_Dashboard" Then
                fp_GetAppointmentsAndMilestones(False, e.SortExpression + " " + sortOrder)
            ElseIf sender.ID = "grid_Contacts" Then
                fp_GetContacts(e.SortExpression + " " + sortOrder)
            ElseIf sender.ID = "grid_Projects" Then
                fp_GetProjects(e.SortExpression + " " + sortOrder)
            ElseIf sender.ID = "grid_ToDo_Dashboard" Then
                fp_GetToDoLists(False, e.SortExpression + " " + sortOrder)
            ElseIf sender.ID = "grid_project_performance" Then
                fp_GetProjectsPerformance(e.SortExpression + " " + sortOrder)
            End If

            ' A grid's first sort keeps the default ASC, and its entry is added after the reload.
            If Not IsExist Then
                myList.Add(sender.ID & ":" + e.SortExpression & ":ASC")
            End If
        Catch ex As Exception
        End Try

    End Sub


    Protected Sub AR_Chart_PostPaint(sender As Object, e As System.Web.UI.DataVisualization.Charting.ChartPaintEventArgs) Handles AR_Chart.PostPaint
        Try
            ' Drawing only for the whole-chart element puts the line on once per paint, not once
            ' per chart part.
            If TypeOf e.ChartElement Is Chart Then
                Dim g As Graphics = e.ChartGraphics.Graphics
                ' Draws a black line across the full chart width, 31 pixels above the bottom edge.
                g.DrawLine(Pens.Black, New Point(0, CInt(e.Chart.Height.Value - 31)), New Point(CInt(e.Chart.Width.Value), CInt(e.Chart.Height.Value - 31)))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Function lf_GetSortOrder(ByVal gridName As String, ByVal sortOrder As String) As String
        Try
            ' The sortOrder argument goes to gf_GetSettings together with the key, and the same
            ' value is returned if reading the setting throws.
            Return gf_GetSettings("", Session("gs_user_ID").ToString & "_" & gridName, sortOrder, "String")
        Catch ex As Exception
            Return sortOrder
        End Try
    End Function

    Private Shared Function GetQuotedFirstCell(ByVal row As Object) As Object
        ' The row is late-bound, so cells(0).text is resolved at run time.
        Return "'" & row.cells(0).text & "'"
    End Function
End Class
End Namespace
