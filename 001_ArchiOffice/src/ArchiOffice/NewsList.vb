Namespace ArchiOffice

''' <summary>
''' The news shown on the dashboard, read from the update server (gc_NewsURL). The file is plain text,
''' one item a line: "title|link|date" (link and date may be left out); blank lines and lines starting
''' with "#" are skipped. Example: "Version 13.0.85 released|http://127.0.0.1:8080/UserService/r85.html|12/01/2013".
''' </summary>
Public NotInheritable Class NewsList

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The items in file order in the columns NewsTitle, NewsLink and NewsDate; no rows when the
    ''' server cannot be read.
    ''' </summary>
    Public Shared Function GetNews() As DataTable
        Dim ldt_news As New DataTable("News")
        ldt_news.Columns.Add("NewsTitle", GetType(String))
        ldt_news.Columns.Add("NewsLink", GetType(String))
        ldt_news.Columns.Add("NewsDate", GetType(String))
        Dim ls_text As String = gf_ReadUpdateServerFile(gc_NewsURL)
        For Each ls_line As String In ls_text.Replace(vbCrLf, vbLf).Split(CChar(vbLf))
            ls_line = ls_line.Trim()
            If ls_line = "" OrElse ls_line.StartsWith("#") Then Continue For
            Dim ls_parts() As String = ls_line.Split("|"c)
            ldt_news.Rows.Add(ls_parts(0).Trim(), If(ls_parts.Length > 1, ls_parts(1).Trim(), ""), If(ls_parts.Length > 2, ls_parts(2).Trim(), ""))
        Next
        Return ldt_news
    End Function

End Class

End Namespace
