Option Strict On
Imports System.Web
Imports System.Web.UI
Imports System.Text.RegularExpressions

Namespace ArchiOffice

Public Class Alert

    'Shows the error message as a JavaScript alert on the page
    Public Shared Sub Show(ByVal pMessage As String)
        Dim theJavaScriptString As String = String.Empty
        Dim theJavaScriptKey As String = String.Empty

        Dim theMessage As String
        theMessage = HttpUtility.JavaScriptStringEncode(pMessage)

        ' The key takes a new Guid on every call, so the check below never finds it registered and
        ' each call in a request adds its own alert.
        theJavaScriptKey = "Javascript_Alert_" + Guid.NewGuid.ToString()

        theJavaScriptString = theJavaScriptString + "alert('" + theMessage + "');"


        ' This must run during a Page request, because DirectCast throws if the current handler is
        ' not a Page.
        Dim currentPage As Page = DirectCast(HttpContext.Current.Handler, Page)
        If currentPage IsNot Nothing AndAlso Not currentPage.ClientScript.IsStartupScriptRegistered(theJavaScriptKey) Then
            Dim sMan As ScriptManager = ScriptManager.GetCurrent(currentPage)
            ' With a ScriptManager on the page, registering through it lets the alert also run
            ' after a partial postback.
            If sMan Is Nothing Then
                currentPage.ClientScript.RegisterStartupScript(currentPage.GetType(), theJavaScriptKey, theJavaScriptString, True)
            Else
                'For those pages that contain scriptmanager control
                ScriptManager.RegisterClientScriptBlock(currentPage, currentPage.GetType(), theJavaScriptKey, theJavaScriptString, True)
            End If
        End If
    End Sub
    'Escapes the single quotes in the string
    Public Shared Function RemoveSingleQuotes(ByVal pStringWithQuotes As String) As String
        ' A quote is escaped only when a word character, whitespace, a listed symbol or another
        ' quote comes before it and no quote comes after it, so "it's" becomes "it\'s" and a
        ' quote at the end is escaped too; what follows the quote is not taken into the match.
        Dim v_Query As New Regex("(\w'|\s'|!'|@'|#'|\$'|%'|\^'|&'|\*'|\('|\)'|\-'|\+'|='|:'|;'|""'|,'|<'|\.'|>'|/'|\?'|\['|\]'|\{'|\}'|'')(?!')")
        Dim v_Matches As MatchCollection = v_Query.Matches(pStringWithQuotes)
        Dim v_Counter As Integer
        For v_Counter = 0 To v_Matches.Count - 1
            pStringWithQuotes = pStringWithQuotes.Replace(v_Matches(v_Counter).Value, v_Matches(v_Counter).Value.Replace("'", "\'"))
        Next
        Return pStringWithQuotes
    End Function
End Class

End Namespace
