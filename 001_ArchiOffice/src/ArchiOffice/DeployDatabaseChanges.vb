' Brings the application's SQL Server database up to the schema and data its running build
' expects. ApplySchemaPatches compares the minor_version stored in ol_client with the build part
' of the executing assembly's file version. It then runs every patch block whose threshold is
' above the stored value, writing checkpoints through fp_UpdateAppVersion as it goes, and one
' block reloads system reports from a local master database through LoadMasterDBSettings. The
' private helpers rebuild invoice line items for parent phases, balance amounts between phase
' levels, rename child phases and add indexes, recursing along project_phase parent_id where
' needed. Except in LoadMasterDBSettings, every statement goes through the session connection
' "cnGlobal".
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.SessionState
Imports System.IO
Namespace ArchiOffice
''' <summary>
''' All members are Shared and reach the database through the current HTTP request's session, so
''' callers need an active HttpContext whose session holds an open connection under "cnGlobal".
''' </summary>
Public Class DeployDatabaseChanges

    ''' <summary>
    ''' Declare Variables
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ls_CurrentAppVersion As String = String.Empty
    ''' <summary>
    ''' These version fields are Shared, so each call of ApplySchemaPatches overwrites them for
    ''' every caller in the process; li_newBuild is the value compared with the stored minor_version
    ''' and written at the end.
    ''' </summary>
    Private Shared li_newMajor As Integer = 0
    Private Shared li_newMinor As Integer = 0
    Private Shared li_newBuild As Integer = 0
    Private Shared li_newRevision As Integer = 0

    ''' <summary>
    ''' ApplySchemaPatches()
    ''' This executes required patch file(s)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ApplySchemaPatches() As Boolean
        'Populate current & new AO Versions
        ls_CurrentAppVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
        li_newMajor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
        li_newMinor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
        li_newBuild = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart
        li_newRevision = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FilePrivatePart

        ''  Run Database scripts
        ''  This is where the one time scripts will run

        'get current database version from ol_client
        Dim li_currentDBVersion As Integer
        Dim li_isCorporate As Integer
        Dim ls_sql As String = String.Empty, elements() As String

        'apply patches if current version in db is less than new minor version
        Dim isDPA As Boolean = False
        Try
            ' Reads the stored patch level, the same column that fp_UpdateAppVersion writes after
            ' each checkpoint.
            li_currentDBVersion = CInt(gf_ExecuteQueryScalar("SELECT minor_version FROM ol_client;", HttpContext.Current.Session("cnGlobal"), "Integer"))

            ' DIRTY HACK:
            ' VBF-22 - ASAP API to go out 7:45 pm 1/17/2014
            ' Here is the thing:
            ' we cannot have both ASAP and DPA desktop installed on the same machine.
            ' however we can deploy 2013 database for ASAP to either ASAP or DPA.
            ' Deploying the same database changes into dpa will upset the code.
            ' example:
            ' ALTER TABLE task DROP COLUMN flag_repeat_closed_task;
            ' Let us deploy only one major change for ASAP to db version 1. After that, if ever a change must be deployed for dpa, we can use this
            ' This is actually a better solution than dirty hacking like this as this piggy backs reliency on whether
            ' It is dpa and the dpa column exist or not.
            If (li_currentDBVersion = 1) Then
                ' A stored version of 1 sets isDPA, and the blocks for 33 and 38 test Not isDPA,
                ' so only those two are skipped for such a database; every other block still runs.
                isDPA = True
            End If

            ' If the database is already at this version, no need to apply the changes.
            If (li_currentDBVersion = li_newBuild) Then
                ' Equality with the assembly build part is the only early exit. Any other stored
                ' value, even a higher one, falls through the blocks to the final write, which
                ' sets minor_version to li_newBuild. The function returns False here and True
                ' after patching, so the caller can tell whether work was done.
                Return False
            End If

            'start applying patches here
            '#########################################################
            '#########################################################
            If li_currentDBVersion < 21 Then
                ' Blocks are cumulative and run top to bottom. A database stored at 50 skips
                ' everything below 51, runs the 52, 53, 57, 59, 74, 75 and 85 blocks, then stores
                ' li_newBuild. This block turns NULL is_selected flags into 0.
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE contact_checkbox SET is_selected = 0 WHERE is_selected IS NULL")
            End If


            'patch v32
            '#########################################################
            '#########################################################
            If li_currentDBVersion < 32 Then

            End If


            'patch v 33
            '#########################################################
            '#########################################################
            If li_currentDBVersion < 33 And Not isDPA Then
                ' Widens company_name to 100 characters and allows NULL on three tables. The
                ' checkpoint write of 33 that follows means a failure in a later block makes the
                ' next run resume at the 38 block.
                ls_sql = "ALTER TABLE ol_client ALTER COLUMN company_name VARCHAR(100) NULL"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
                ls_sql = "ALTER TABLE contact ALTER COLUMN company_name VARCHAR(100) NULL"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
                ls_sql = "ALTER TABLE address ALTER COLUMN company_name VARCHAR(100) NULL"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

                fp_UpdateAppVersion(33)
            End If

            'patch v 38
            If li_currentDBVersion < 38 And Not isDPA Then
                ' Sets task_id to NULL on rows where it holds the GUID literal shown.
                ls_sql = "UPDATE time_expense SET task_id = NULL WHERE task_id = '00000000-0000-0000-0000-000000000000'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

                fp_UpdateAppVersion(38)
            End If

            If li_currentDBVersion < 43 Then

            End If

            'patch v 44
            If li_currentDBVersion < 44 Then

            End If

            'patch v 45
            If li_currentDBVersion < 45 Then

            End If

            'patch v 46
            If li_currentDBVersion < 46 Then

            End If

            'patch v 47
            If li_currentDBVersion < 47 Then

            End If

            'patch v 48
            If li_currentDBVersion < 48 Then
                ls_sql = "ALTER TABLE invoice_options ALTER COLUMN invoice_message VARCHAR(MAX) NULL;"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

                ' Checkpoints here are one below the block's threshold. After this block
                ' minor_version is 47, which is still below 48, so a rerun after a later failure
                ' executes this ALTER again.
                fp_UpdateAppVersion(47)
            End If

            'patch v 49
            If li_currentDBVersion < 49 Then
                ' Blocks that only write a checkpoint still move minor_version forward, so a rerun
                ' after a later failure skips everything up to that point.
                fp_UpdateAppVersion(48)
            End If

            'patch v 51
            If li_currentDBVersion < 51 Then

            End If


            If li_currentDBVersion < 52 Then
                fp_UpdateAppVersion(51)
            End If


            If li_currentDBVersion < 53 Then

                ' Widens file_unc_path to 700 characters. Then, for each of four indexes, it drops
                ' the index if sysindexes lists its name and creates it again, so the batch can
                ' run against a database that already has them. The whole string is sent as one
                ' batch in a single call.
                ls_sql = "ALTER TABLE document ALTER COLUMN file_unc_path VARCHAR(700) ;" _
                    & "IF EXISTS (SELECT name FROM sysindexes WHERE name = 'Doc_Index2013') DROP INDEX Doc_Index2013 ON document" _
                    & " CREATE NONCLUSTERED INDEX Doc_Index2013  ON document(parent_id,is_folder,pref_document_template_id,clc_project_id,create_date,document_status) ;" _
                    & "IF EXISTS (SELECT name FROM sysindexes WHERE name = 'TE_Index2013') DROP INDEX TE_Index2013 ON time_expense" _
                    & " CREATE NONCLUSTERED INDEX TE_Index2013  ON time_expense(charge_status_id)" _
                    & " IF EXISTS (SELECT name FROM sysindexes WHERE name = 'Doc_UNC_Index2013') DROP INDEX Doc_UNC_Index2013 ON document" _
                    & " ;CREATE NONCLUSTERED INDEX Doc_UNC_Index2013  ON document(file_unc_path)" _
                    & " IF EXISTS (SELECT name FROM sysindexes WHERE name = 'Doc_project_Index2013') DROP INDEX Doc_project_Index2013 ON document_project" _
                    & " CREATE NONCLUSTERED INDEX Doc_project_Index2013  ON document_project(project_id,document_id);"

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

                fp_UpdateAppVersion(52)
            End If

            If li_currentDBVersion < 57 Then
                ' Flips negative retainer_payment_from values to positive, so -250 becomes 250.
                ' NULLs count as 0 in the test and are left untouched.
                ls_sql = "UPDATE invoice SET retainer_payment_from = ISNULL(retainer_payment_from,0) * -1 WHERE ISNULL(retainer_payment_from,0) < 0"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

                ' Copies into a work table TEMP the invoice ids of transaction_items rows whose
                ' invoice_id equals invoice_id_on. It then takes one id at a time, sets that
                ' invoice's retainer_payment_from to the sum of amounts on rows that reference it
                ' in either column, and deletes every TEMP row with that id, so duplicates leave
                ' together. When TEMP is empty it is dropped. SELECT INTO needs no table named
                ' TEMP to exist beforehand.
                ls_sql = "DECLARE @INVID uniqueidentifier " _
                    & "SELECT invoice_id INTO TEMP FROM transaction_items WHERE invoice_id = invoice_id_on " _
                    & "WHILE ((SELECT COUNT(invoice_id) FROM TEMP) <> 0) " _
                    & "BEGIN " _
                    & "SELECT TOP 1 @INVID = invoice_id FROM temp  " _
                    & "UPDATE invoice SET retainer_payment_from =  (SELECT SUM(ISNULL(amount, 0)) FROM transaction_items WHERE invoice_id = @INVID OR invoice_id_on = @invid) " _
                    & " WHERE invoice_id = @INVID  " _
                    & "DELETE FROM temp WHERE invoice_id = @INVID " _
                    & "End " _
                    & "DROP table TEMP"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

                fp_UpdateAppVersion(57)
            End If

            If li_currentDBVersion < 59 Then
                fp_UpdateAppVersion(58)
            End If

            If li_currentDBVersion < 61 Then

            End If


            If li_currentDBVersion < 74 Then
                fp_UpdateAppVersion(73)
            End If

            If li_currentDBVersion < 75 Then
                ' Sets each phase's clc_actual_hours to the hours on its slip_type_id 1 rows, and
                ' its clc_expenses to bill_rate * hours on its slip_type_id 2 rows. For example, 2
                ' h at 50 plus 1 h at 30 gives 130. A phase with no matching rows gets NULL,
                ' because SUM over no rows is NULL.
                ls_sql = "UPDATE project_phase SET clc_actual_hours = (SELECT SUM(hours) FROM time_expense WHERE slip_type_id = 1 AND project_phase.project_phase_id = time_expense.phase_id);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
                ls_sql = "UPDATE project_phase SET clc_expenses= (SELECT SUM(bill_rate * hours) FROM time_expense WHERE slip_type_id = 2 AND project_phase.project_phase_id = time_expense.phase_id) ;"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
                fp_UpdateAppVersion(74)
            End If

            'patch v 77
            If li_currentDBVersion < 77 Then

            End If

            If li_currentDBVersion < 85 Then
                ' Removes system reports whose IsCustom, with NULL read as 0, is neither 1 nor 3,
                ' then copies the report rows from the master database file. The delete runs first
                ' so the reloaded rows replace the old system reports instead of being added next
                ' to them.
                ls_sql = "DELETE FROM report where flag_system=1 AND ISNULL(IsCustom,0) NOT IN (1, 3);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
                LoadMasterDBSettings("report")
                fp_UpdateAppVersion(84)
            End If

            'update db version
            fp_UpdateAppVersion(li_newBuild)

            Return True

        Catch ex As Exception
            ' The error goes on to the caller, so a failed patch is not taken for an
            ' already-current database. The stored version stays at the last checkpoint written.
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Loads invoice line items that are flagged to show on the invoice and whose phase has a
    ''' parent phase, joining invoice_lineitems to project_phase.
    ''' </summary>
    Private Shared Function fp_MarkBillFlagForParents()
        Dim ldt_temp As New DataTable

        Dim ls_sql As String = "select invoice_lineitem_id, phase_name, il.flag_show_on_invoice, invoice_id, parent_id from invoice_lineitems IL INNER JOIN project_phase PP ON IL.project_phase_id = PP.project_phase_id WHERE parent_id IS NOT NULL " _
                               & " AND il.flag_show_on_invoice = 1"
        ldt_temp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
    End Function

    ''' <summary>
    ''' For each line item on an invoice with is_legacy_invoice NULL whose phase has a parent, asks
    ''' fp_InsertMissingParent to give that parent a line item on the same invoice. Several sibling
    ''' rows can name the same parent; the count check in fp_InsertMissingParent lets only the first
    ''' one insert.
    ''' </summary>
    Private Shared Function fp_CheckMissingParents()
        Dim ldt_temp As New DataTable

        Dim ls_sql As String = "Select parent_id, IL.* from project_phase PP INNER JOIN invoice_lineitems IL ON pp.project_phase_id = IL.project_phase_id WHERE " _
                               & "invoice_id IN(select INVOICE_ID from invoice IL where is_legacy_invoice IS NULL) AND parent_id IS NOT NULL"

        ldt_temp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        For Each ldr_row As DataRow In ldt_temp.Rows
            fp_InsertMissingParent(ldr_row("parent_id").ToString(), ldr_row("invoice_id").ToString, ldr_row("project_id").ToString)
        Next
    End Function


    Private Shared Function fp_InsertMissingParent(ByVal pPhaseId As String, ByVal pInvId As String, ByVal pProject_id As String)
        Dim ls_insertSql As String
        Dim ldt_temp As New DataTable
        Dim lcmd As New SqlCommand
        Dim lsqlDataReader As SqlDataReader

        ' An existing line item for this phase on this invoice ends the call, which also stops the
        ' upward recursion at the first ancestor that is already present.
        Dim ls_sql As String = "SELECT count(invoice_lineitem_id) FROM invoice_lineitems WHERE project_phase_id = '" + pPhaseId + "' AND invoice_id = '" + pInvId + "'"
        If gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal")) = "0" Then

            ' Aggregates this invoice's line items on the phase's direct children. Amounts are
            ' summed, and the three percentages are averages weighted by clc_budget_fees_fixed:
            ' fixed fees 100 and 300 with bill percents 50 and 10 give (50*100 + 10*300) / 400 =
            ' 20. clc_invoiced_percent is invoiced fixed fees divided by budget fixed fees. A
            ' fixed-fee total of 0 or less yields 0 for all four percentages instead of a
            ' division.
            ls_sql = "Select ISNULL(SUM(ISNULL(amount, 0)), 0) AS amount, ISNULL(SUM(ISNULL(IL.clc_budget_fees_fixed,0)), 0) AS clc_budget_fees_fixed, ISNULL(SUM(ISNULL(IL.invoice_bill_fees,0)), 0) AS invoice_bill_fees, ISNULL(SUM(ISNULL(IL.clc_invoiced_fees_remaining,0)), 0) AS clc_invoiced_fees_remaining, ISNULL(SUM(ISNULL(IL.clc_invoiced_fees_fixed,0)), 0) AS clc_invoiced_fees_fixed," _
                & "CASE WHEN SUM(ISNULL(IL.clc_budget_fees_fixed,0)) > 0 THEN SUM(ISNULL(IL.invoice_bill_percent, 0) * ISNULL(IL.clc_budget_fees_fixed, 0)) / SUM(ISNULL(IL.clc_budget_fees_fixed,0)) ELSE 0 END AS invoice_bill_percent, " _
                & "CASE WHEN SUM(ISNULL(IL.clc_budget_fees_fixed,0)) > 0 THEN SUM(ISNULL(IL.clc_budget_percent, 0) * ISNULL(IL.clc_budget_fees_fixed, 0)) / SUM(ISNULL(IL.clc_budget_fees_fixed,0)) ELSE 0 END AS clc_budget_percent, " _
                & "CASE WHEN SUM(ISNULL(IL.clc_budget_fees_fixed,0)) > 0 THEN SUM(ISNULL(IL.clc_actual_percent, 0) * ISNULL(IL.clc_budget_fees_fixed, 0)) / SUM(ISNULL(IL.clc_budget_fees_fixed,0)) ELSE 0 END AS clc_actual_percent, " _
                & "CASE WHEN SUM(ISNULL(IL.clc_budget_fees_fixed,0)) > 0 THEN SUM(ISNULL(IL.clc_invoiced_fees_fixed,0)) / SUM(ISNULL(IL.clc_budget_fees_fixed,0)) ELSE 0 END AS clc_invoiced_percent" _
                & " from project_phase PP INNER JOIN invoice_lineitems IL ON pp.project_phase_id = IL.project_phase_id WHERE invoice_id = '" + pInvId + "' AND parent_id = '" + pPhaseId + "'"

            With lcmd
                .CommandText = ls_sql
                .Connection = HttpContext.Current.Session("cnGlobal")
                lsqlDataReader = lcmd.ExecuteReader()
            End With
            ' An aggregate without GROUP BY returns one row even when no child line items match,
            ' so in that case the insert runs with zero sums.
            If lsqlDataReader.HasRows Then
                lsqlDataReader.Read()
                ' The new row takes its values from the reader in the same order as the column
                ' list, with ol_client_id 1 and both node_expanded_for_billing and
                ' flag_show_on_invoice set to 1.
                ls_insertSql = "INSERT INTO invoice_lineitems(invoice_lineitem_id, project_id, invoice_id, ol_client_id, project_phase_id, amount, clc_budget_percent, clc_budget_fees_fixed, clc_actual_percent, clc_invoiced_percent, clc_invoiced_fees_fixed, invoice_bill_percent, invoice_bill_fees, clc_invoiced_fees_remaining, node_expanded_for_billing, flag_show_on_invoice) VALUES ('" _
               & Guid.NewGuid.ToString() & "', '" _
               & pProject_id & "', '" _
               & pInvId & "', " _
               & "1, '" _
               & pPhaseId & "', " _
               & "" & lsqlDataReader("amount") & "," & lsqlDataReader("clc_budget_percent") & ", " & lsqlDataReader("clc_budget_fees_fixed") & ", " & lsqlDataReader("clc_actual_percent") & ", " _
               & "" & "" & lsqlDataReader("clc_invoiced_percent") & "," & lsqlDataReader("clc_invoiced_fees_fixed") & ", " & lsqlDataReader("invoice_bill_percent") & ", " & lsqlDataReader("invoice_bill_fees") & ", " _
               & "" & "" & lsqlDataReader("clc_invoiced_fees_remaining") & ", " & 1 & ", " & 1 & ")"

                ' The reader must be closed before the insert and ExecuteScalar can use the same connection.
                lsqlDataReader.Close()
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_insertSql)

                ' Reuses the command on the same connection to read this phase's own parent and
                ' recurse upward. A NULL parent_id converts to an empty string and ends the climb.
                ls_sql = "Select parent_id from project_phase PP WHERE project_phase_id = '" & pPhaseId & "'"
                lcmd.CommandText = ls_sql
                Dim ls_parent As String = lcmd.ExecuteScalar().ToString()
                If Not ls_parent = "" Then
                    fp_InsertMissingParent(ls_parent, pInvId, pProject_id)
                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Runs three aggregate queries for the levels below phaseid, deepest first:
    ''' great-grandchildren, then grandchildren, then children. Each sums the amount of every line
    ''' item on that level's phases; the left join lets phases without items add nothing. It takes
    ''' the largest text value of each id, so when a level has several parents only one is compared.
    ''' Each one-row result goes to fp_InsertData.
    ''' </summary>
    Private Shared Function fp_CorrectAmount(ByVal phaseid As String) As Boolean
        ' Get Grandparent and Grandchild and compare their amount
        Dim ldt_temp As DataTable
        Dim ls_sql As String = "Select ISNULL(SUM(amount),0)  as amount, max(convert(varchar(100),pp.parent_id)) as parent_id, max(convert(varchar(100),pp.project_id)) as project_id, " _
                             & " max(convert(varchar(100),il.invoice_id)) as invoice_id, max(convert(varchar(100),pp.project_phase_id)) as project_phase_id " _
                             & " from project_phase pp " _
                             & " left join invoice_lineitems il on il.project_phase_id = pp.project_phase_id " _
                             & " where pp.project_phase_id in( " _
                             & "SELECT project_phase_id from project_phase WHERE parent_id IN ( SELECT project_phase_id from project_phase WHERE parent_id IN(SELECT project_phase_id from project_phase WHERE parent_id ='" & phaseid & "') ))  ;"

        ldt_temp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        If Not ldt_temp Is Nothing AndAlso ldt_temp.Rows.Count > 0 Then
            fp_InsertData(ldt_temp.Rows(0))
        End If

        ls_sql = "Select ISNULL(SUM(amount),0) as amount, max(convert(varchar(100),pp.parent_id)) as parent_id, max(convert(varchar(100),pp.project_id)) as project_id, max(convert(varchar(100),il.invoice_id)) as invoice_id, " _
                 & "max(convert(varchar(100),pp.project_phase_id)) as project_phase_id " _
                 & " from project_phase pp " _
                 & " left join invoice_lineitems il on il.project_phase_id = pp.project_phase_id " _
                 & " where pp.project_phase_id in( " _
                 & " SELECT project_phase_id from project_phase WHERE parent_id IN(" _
                 & "SELECT project_phase_id from project_phase WHERE parent_id ='" & phaseid & "')) ;"
        ldt_temp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        If Not ldt_temp Is Nothing AndAlso ldt_temp.Rows.Count > 0 Then
            fp_InsertData(ldt_temp.Rows(0))
        End If

        ls_sql = "Select ISNULL(SUM(amount),0) as amount, max(convert(varchar(100),pp.parent_id)) as parent_id, max(convert(varchar(100),pp.project_id)) as project_id, " _
                 & " max(convert(varchar(100),il.invoice_id)) as invoice_id, max(convert(varchar(100),pp.project_phase_id)) as project_phase_id " _
                 & " from project_phase pp " _
                 & " left join invoice_lineitems il on il.project_phase_id = pp.project_phase_id " _
                 & " where pp.project_phase_id in( " _
                 & " SELECT project_phase_id from project_phase WHERE parent_id ='" & phaseid & "')  ;"
        ldt_temp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        If Not ldt_temp Is Nothing AndAlso ldt_temp.Rows.Count > 0 Then
            fp_InsertData(ldt_temp.Rows(0))
        End If

    End Function

    ''' <summary>
    ''' Compares a level's total with the total of line items on the phase in its parent_id, and
    ''' inserts the gap as one new line item; equal totals insert nothing. If the level is lower,
    ''' for example 300 against 500, the 200 goes on the level's own project_phase_id. A parent_id
    ''' that is DBNull or empty, turned into text by &amp; "", skips the row.
    ''' </summary>
    Private Shared Sub fp_InsertData(pRow As DataRow)
        If Not pRow("parent_id") & "" = "" Then

            ' for each of this missing parent insert for missing parent.
            Dim ls_sql As String = "SELECT ISNULL(SUM(amount),0) amount, max(convert(varchar(100),project_phase_id)) AS project_phase_id," _
                                   & " max(convert(varchar(100),project_id)) AS  project_id, max(convert(varchar(100),invoice_id)) AS invoice_id" _
                                   & " FROM invoice_lineitems WHERE project_phase_id = '" & pRow("parent_id") & "';"
            Dim ldt_temp As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            If Not ldt_temp Is Nothing AndAlso ldt_temp.Rows.Count > 0 Then

                ' A level above its parent, for example 500 against 300, puts 200 on the parent
                ' phase. If the parent has no line items, its MAX project_phase_id is NULL and the
                ' row is built from pRow's parent_id. Math.Abs makes every inserted amount
                ' positive, whichever total is larger.
                If pRow("amount") > ldt_temp.Rows(0)("amount") Then
                    ' add amount as negative in grandparent
                    If ldt_temp.Rows(0)("project_phase_id") & "" = "" Then
                        ' missing grandparent
                        fp_Insert_InvLineItem(pRow, Math.Abs(ldt_temp.Rows(0)("amount") - pRow("amount")), True)
                    Else
                        'add amount as negative in grandparent
                        fp_Insert_InvLineItem(ldt_temp.Rows(0), Math.Abs(pRow("amount") - ldt_temp.Rows(0)("amount")))

                    End If

                ElseIf pRow("amount") < ldt_temp.Rows(0)("amount") Then

                    ' add amount as positive in grandparent 
                    fp_Insert_InvLineItem(pRow, Math.Abs(ldt_temp.Rows(0)("amount") - pRow("amount")))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both branches write the same columns: amount and clc_invoiced_fees_fixed are both pDiff,
    ''' ol_client_id is 2, flag_show_on_invoice is 0, and no invoice_id is given. isMissingParent
    ''' only chooses whether the row goes on pRow's parent_id or on its project_phase_id.
    ''' </summary>
    Private Shared Sub fp_Insert_InvLineItem(pRow As DataRow, pDiff As Decimal, Optional isMissingParent As Boolean = False)
        Dim lstr As String = ""
        If isMissingParent Then
            lstr = "INSERT INTO invoice_lineitems (invoice_lineitem_id,project_id,ol_client_id,project_phase_id,amount,clc_invoiced_fees_fixed, flag_show_on_invoice)VALUES('" _
                    & Guid.NewGuid.ToString() & "','" & pRow("project_id").ToString() & "',2,'" _
                    & pRow("parent_id").ToString() & "','" & pDiff & "','" & pDiff & "', 0);"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lstr)
        Else
            lstr = "INSERT INTO invoice_lineitems (invoice_lineitem_id,project_id,ol_client_id,project_phase_id,amount,clc_invoiced_fees_fixed, flag_show_on_invoice)VALUES('" _
                    & Guid.NewGuid.ToString() & "','" & pRow("project_id").ToString() & "',2,'" _
                    & pRow("project_phase_id").ToString() & "','" & pDiff & "','" & pDiff & "', 0);"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lstr)
        End If

    End Sub


    ''' <summary>
    ''' Sets each child's clc_display_phasename to its parent's display name, a colon and its own
    ''' phase_name, so "Design" and "Sketch" become "Design:Sketch". It then recurses into the
    ''' children that had no display name before the update. Each recursive call has its own Try, so
    ''' an error ends only that branch and does not reach the caller.
    ''' </summary>
    Private Shared Function fp_UpdateChildren(ByVal pParentId As String)
        '' not used for now
        Dim ldt_temp As New DataTable
        Dim ls_sql As String
        Try


            ' Must run before the UPDATE below; this list, not the result of the update, decides
            ' which children are descended into.
            ls_sql = "SELECT phase_name, project_phase_id FROM project_phase WHERE ISNULL(clc_display_phasename, '') = '' AND parent_id ='" + pParentId + "'"
            ldt_temp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)

            ls_sql = "UPDATE pp1 SET pp1.clc_display_phasename = pp2.clc_display_phasename + ':' + pp1.phase_name FROM project_phase PP1 INNER JOIN project_phase PP2 ON pp1.parent_id=pp2.project_phase_id WHERE pp1.parent_id ='" + pParentId + "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

            If Not ldt_temp Is Nothing AndAlso ldt_temp.Rows.Count() > 0 Then
                For Each ldr_row As DataRow In ldt_temp.Rows
                    fp_UpdateChildren(ldr_row("project_phase_id").ToString())
                Next
            End If
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Each statement checks sysindexes for the index name with IF NOT EXISTS, so running the
    ''' routine again adds only the indexes that are absent.
    ''' </summary>
    Private Shared Sub fp_CreateIndex()

        Dim ls_sql As String = ""

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_Project_modifydate')"
        ls_sql += " CREATE INDEX pk_Project_modifydate ON Project(modify_date);"

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_Project_modifydate')"
        ls_sql += " CREATE INDEX pk_Project_modifydate ON Project(modify_date);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_Project_createdate')"
        ls_sql += " CREATE INDEX pk_Project_createdate ON Project(create_date);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeexpense_createdate')"
        ls_sql += " CREATE INDEX pk_timeexpense_createdate ON Project(create_date);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_starttime')"
        ls_sql += " CREATE INDEX pk_timeExpense_starttime ON time_expense(start_time);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_endtime')"
        ls_sql += " CREATE INDEX pk_timeExpense_endtime ON time_expense(end_time);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_approveddate')"
        ls_sql += " CREATE INDEX pk_timeExpense_approveddate ON time_expense(approved_date);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_startdatetime')"
        ls_sql += " CREATE INDEX pk_timeExpense_startdatetime ON time_expense(start_datetime);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_enddatetime')"
        ls_sql += " CREATE INDEX pk_timeExpense_enddatetime ON time_expense(end_datetime);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_slipdate')"
        ls_sql += " CREATE INDEX pk_timeExpense_slipdate ON time_expense(slip_date);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

        ls_sql = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_Invoice_invoice_date')"
        ls_sql += " CREATE INDEX pk_Invoice_invoice_date ON Invoice(invoice_date);"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)


    End Sub

    ''' <summary>
    ''' fp_UpdateAppVersion(pUpdateBuild)
    ''' Used as an indication that a database patch has beewn applied.
    ''' This can be used for error reporting
    ''' </summary>
    ''' <param name="pUpdateBuild"></param>
    ''' <remarks></remarks>
    Private Shared Sub fp_UpdateAppVersion(ByVal pUpdateBuild As Integer)
        Dim ls_sql As String = String.Empty
        Dim olStr As String = String.Empty

        ' Reads the ol_client id and sets minor_version on that row. For example, pUpdateBuild 47
        ' gives UPDATE ol_client SET minor_version = 47 WHERE id = '<id>'. ApplySchemaPatches
        ' reads this column on its next call.
        olStr = gf_ExecuteQueryScalar("SELECT id FROM ol_client;", HttpContext.Current.Session("cnGlobal"))
        ls_sql = "UPDATE ol_client "
        ls_sql = ls_sql & "SET " & "minor_version = " & pUpdateBuild & ""
        ls_sql = ls_sql & " WHERE id = '" & olStr & "';"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
    End Sub

    ''' <summary>
    ''' Copies every row of sTableName, optionally filtered, from MasterDB.cdb in the Setting folder
    ''' under the current request's directory into the SQL Server table of the same name.
    ''' whereClause is appended verbatim after the table name, so it must carry its own WHERE
    ''' keyword.
    ''' </summary>
    Private Shared Sub LoadMasterDBSettings(ByRef sTableName As String, Optional ByVal whereClause As String = "")
        Try
            Dim lc_Conn As New SqlClient.SqlConnection(SQLNative.ConnectionString)
            Dim lcmd As New SqlClient.SqlCommand
            Dim lda As SqlClient.SqlDataAdapter
            Dim lcb As SqlClient.SqlCommandBuilder
            lcmd.Connection = lc_Conn
            If Not HttpContext.Current.Session("AOCommandTimeOut") Is Nothing Then
                lcmd.CommandTimeout = HttpContext.Current.Session("AOCommandTimeOut")
            End If
            lc_Conn.Open()

            Dim ls_MasterDBPath As String = HttpContext.Current.Server.MapPath(".") & "\Setting" & "\MasterDB.cdb"

            'READ & WRITE FROM HERE >> GETFROM MASTERDB...
            Dim connString As String = ""
            connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ls_MasterDBPath & ""

            Dim oleDBConn As New OleDb.OleDbConnection(connString)
            oleDBConn.Open()

            Dim ls_sqlCom As String = ""


            ls_sqlCom = "SELECT * FROM " & sTableName & " " & whereClause & ";"

            Dim ldt_MasterDBSettings As DataTable = gf_GetDataTableOLEDB(ls_sqlCom, oleDBConn)

            ' WHERE 1=2 returns no rows, so Fill creates an empty table with the SQL Server
            ' schema, from which the command builder derives the INSERT used by Update.
            ls_sqlCom = "SELECT * FROM " & sTableName & " WHERE 1=2;"


            Dim ldst_InsertDataSet As New DataSet
            lda = New SqlClient.SqlDataAdapter(ls_sqlCom, lc_Conn)
            lcb = New SqlClient.SqlCommandBuilder(lda)
            lda.Fill(ldst_InsertDataSet, sTableName)


            Dim larr_row As Object()
            ' Rows are added by position from ItemArray, so the master table's columns must match
            ' the SQL Server table's in order and type. More values than columns make Rows.Add
            ' throw.
            For li_row As Integer = 0 To ldt_MasterDBSettings.Rows.Count - 1
                larr_row = ldt_MasterDBSettings.Rows(li_row).ItemArray()
                ldst_InsertDataSet.Tables(sTableName).Rows.Add(larr_row)
                larr_row = Nothing
            Next
            Try
                ' Update sends one INSERT for each added row, and the Finally closes the SQL
                ' connection even when an insert fails.
                lda.Update(ldst_InsertDataSet, sTableName)
            Finally
                lc_Conn.Close()
            End Try
            ldst_InsertDataSet.Dispose()
            lcmd.Dispose()
            oleDBConn.Close()
            lda.Dispose()
            lcb.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


End Class

End Namespace
