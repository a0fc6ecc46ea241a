Imports System.IO
Imports System.Net

Namespace ArchiOffice

''' <summary>
''' Reads the patch notice from the update server (gs_PatchUpdateURL). The file is plain text: an
''' optional first line "version=13.0.86.0" naming the patch's build, then the notice itself (HTML is
''' allowed), for example:
'''   version=13.0.86.0
'''   A patch for ArchiOffice is available. &lt;a href='...'&gt;Download&lt;/a&gt;
''' </summary>
Module mdlPatchUpdate

    ''' <summary>
    ''' The notice as HTML, or "" when there is none or the server cannot be read. With pb_onlyNewer a
    ''' notice whose version is not newer than this build gives "".
    ''' </summary>
    Public Function gp_GetUpdates(ByVal pb_onlyNewer As Boolean) As String
        Dim ls_text As String = gf_ReadUpdateServerFile(gs_PatchUpdateURL)
        If ls_text.Trim() = "" Then Return ""
        Dim ls_lines As New List(Of String)(ls_text.Replace(vbCrLf, vbLf).Split(CChar(vbLf)))
        Dim ls_first As String = ls_lines(0).Trim()
        If ls_first.StartsWith("version=", StringComparison.OrdinalIgnoreCase) Then
            ls_lines.RemoveAt(0)
            Dim lv_patch As Version = Nothing
            If pb_onlyNewer AndAlso Version.TryParse(ls_first.Substring(8).Trim(), lv_patch) Then
                If lv_patch <= fp_ThisVersion() Then Return ""
            End If
        End If
        Return String.Join(vbLf, ls_lines.ToArray()).Trim()
    End Function

    ''' <summary>
    ''' The text of a file on the update server, or "" when it cannot be read within 10 seconds.
    ''' </summary>
    Friend Function gf_ReadUpdateServerFile(ByVal ps_url As String) As String
        Try
            If String.IsNullOrEmpty(ps_url) Then Return ""
            Dim lreq As HttpWebRequest = CType(WebRequest.Create(ps_url), HttpWebRequest)
            lreq.Timeout = 10000
            lreq.ReadWriteTimeout = 10000
            Using lresp As WebResponse = lreq.GetResponse()
                Using lreader As New StreamReader(lresp.GetResponseStream())
                    Return lreader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function fp_ThisVersion() As Version
        Dim ls_file As String = FileVersionInfo.GetVersionInfo(GetType(mdlPatchUpdate).Assembly.Location).FileVersion
        Dim lv_this As Version = Nothing
        If Version.TryParse(If(ls_file, ""), lv_this) Then Return lv_this
        Return GetType(mdlPatchUpdate).Assembly.GetName().Version
    End Function

End Module

End Namespace
