' Builds small JavaScript blocks on the server and registers them with the page handling the
' current request so that they run in the browser. Confirm and ConfirmWithActionScript show a
' confirm dialog, OpenModalWindow opens a centred popup, ScrollElementIntoView scrolls to an
' element on load, and RegisterHiddenField adds a hidden field. Every method finds the page by
' casting HttpContext.Current.CurrentHandler to Page, so each must be called during a request
' served by a Page. The confirm blocks use a new Guid key on every call, so repeated calls add
' repeated dialogs. The modal window and scroll scripts use fixed keys, so only the first call in
' a request is registered.
Option Strict On

Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.UI

Namespace ArchiOffice

Public Class JS

    'Displays the JavaScript confirm dialog from server code
    Public Overloads Shared Function Confirm(ByVal pMessage As String, ByVal hiddenField_name As String) As Boolean

        Dim theMessage As String
        theMessage = HttpUtility.JavaScriptStringEncode(pMessage)

        Dim theFieldName As String = HttpUtility.JavaScriptStringEncode(hiddenField_name)

        Dim showConfirm As Boolean

        Dim csBlock As New StringBuilder

        ' The hidden input is written inside the startup block, so it lands in the form and starts
        ' at '0'. On OK, the script sets it to '1' and submits document.forms[0], the first form
        ' on the page. On Cancel it stays '0' and nothing is posted.
        csBlock.Append("<INPUT type=hidden value='0' name='" & HttpUtility.HtmlAttributeEncode(hiddenField_name) & "'/>")
        csBlock.Append("<script language=javascript>")
        ' Chr(34) wraps the message in double quotes. JavaScriptStringEncode escapes quotes and
        ' line breaks, so the message cannot end the literal early.
        csBlock.Append(" if(confirm( " & Chr(34) & theMessage & Chr(34) & " ))")
        csBlock.Append(" { ")
        csBlock.Append("document.forms[0]['" & theFieldName & "'].value='1';document.forms[0].submit(); }")
        csBlock.Append(" else { ")
        csBlock.Append("document.forms[0]['" & theFieldName & "'].value='0'; }")
        csBlock.Append("</script>")

        ' DirectCast throws InvalidCastException when the handler is not a Page, for example in a
        ' generic handler.
        Dim currentPage As Page = DirectCast(HttpContext.Current.CurrentHandler, Page)

        ' The key contains a fresh Guid, so the IsStartupScriptRegistered check below never finds
        ' an earlier block.
        Dim theConfirmKey As String = "Javascript_Confirm_" + Guid.NewGuid.ToString()

        If currentPage IsNot Nothing And Not currentPage.ClientScript.IsStartupScriptRegistered(theConfirmKey) Then
            currentPage.ClientScript.RegisterStartupScript(currentPage.GetType(), theConfirmKey, csBlock.ToString())
        End If



        ' showConfirm is never assigned, so the caller always gets False. The user's choice
        ' reaches the server only as the hidden field's value on the postback that OK triggers.
        Return showConfirm
    End Function

    Public Overloads Shared Function ConfirmWithActionScript(ByVal pMessage As String, ByVal actionScript As String) As Boolean

        Dim theMessage As String
        theMessage = HttpUtility.JavaScriptStringEncode(pMessage)

        Dim showConfirm As Boolean

        Dim csBlock As New StringBuilder

        csBlock.Append("<script language=javascript>")
        csBlock.Append(" if(confirm( " & Chr(34) & theMessage & Chr(34) & " ))")
        csBlock.Append(" { ")
        ' actionScript is inserted as raw JavaScript and runs only when the user presses OK. The
        ' caller must pass a valid statement; a ';' is appended after it.
        csBlock.Append(actionScript & "; }")
        csBlock.Append(" else { ")
        csBlock.Append(" }")
        csBlock.Append("</script>")

        Dim currentPage As Page = DirectCast(HttpContext.Current.CurrentHandler, Page)

        Dim theConfirmKey As String = "Javascript_Confirm_" + Guid.NewGuid.ToString()

        If currentPage IsNot Nothing And Not currentPage.ClientScript.IsStartupScriptRegistered(theConfirmKey) Then
            currentPage.ClientScript.RegisterStartupScript(currentPage.GetType(), theConfirmKey, csBlock.ToString())
        End If



        Return showConfirm
    End Function


    'Escapes the single quotes in the string
    Public Shared Function RemoveSingleQuotes(ByVal pStringWithQuotes As String) As String
        ' The Matches result is computed once on the input. Each String.Replace call then replaces
        ' every occurrence of the matched text anywhere in the string, not only at the match
        ' position. For example, "x''": "x'" is rejected because a quote follows, but "''" at the
        ' end matches, giving "x\'\'".
        Dim v_Query As New Regex("(\w'|\s'|!'|@'|#'|\$'|%'|\^'|&'|\*'|\('|\)'|\-'|\+'|='|:'|;'|""'|,'|<'|\.'|>'|/'|\?'|\['|\]'|\{'|\}'|'')(?!')")
        Dim v_Matches As MatchCollection = v_Query.Matches(pStringWithQuotes)
        Dim v_Counter As Integer
        For v_Counter = 0 To v_Matches.Count - 1
            pStringWithQuotes = pStringWithQuotes.Replace(v_Matches(v_Counter).Value, v_Matches(v_Counter).Value.Replace("'", "\'"))
        Next
        Return pStringWithQuotes
    End Function

    Public Shared Sub OpenModalWindow(ByVal pPage As String, ByVal pWidth As String, ByVal pHeight As String)
        Dim csBlock As New StringBuilder

        '1) Microsoft Internet Explorer 6 – usare showModalDialog con l’attributo dialogWidth e specificando le dimensioni così come comparirebbe essendo escluse barre del browser, link etc.

        '2) Mmozilla Firefox 2 – usare showModalDialog però specificando le misure che comprendono sia le barre che il contenuto da mostrare

        '3) Microsoft Internet Explorer 7 – usare showModalDialog con l’attributo dialogWidth e utilizzando le misure specificate dell’altezza e larghezza della finestra comprensive delle barre eccetera + inserire 50 ad entrambe queste misure.


        csBlock.Append("<script type=""text/javascript"" language=""javascript"">" + vbCrLf)

        ' pWidth and pHeight are emitted as bare JavaScript numbers, so they must be numeric text.
        ' CDbl below also parses pWidth and throws on non-numeric input.
        csBlock.Append("var pWidth  = " & pWidth & ";" + vbCrLf)
        csBlock.Append("var pHeight = " & pHeight & ";" + vbCrLf)
        csBlock.Append("var theWidth;" + vbCrLf)
        csBlock.Append("var theHeight;" + vbCrLf)

        csBlock.Append("//Client Width" + vbCrLf)
        csBlock.Append("if (window.innerWidth) " + vbCrLf)
        csBlock.Append("theWidth = window.innerWidth;" + vbCrLf)
        csBlock.Append("else if (document.documentElement && document.documentElement.clientWidth)" + vbCrLf)
        csBlock.Append("theWidth = document.documentElement.clientWidth;" + vbCrLf)
        csBlock.Append("else if (document.body) " + vbCrLf)
        csBlock.Append("theWidth = document.body.clientWidth;" + vbCrLf)

        csBlock.Append("//Client Height" + vbCrLf)
        csBlock.Append("if (window.innerHeight) " + vbCrLf)
        csBlock.Append("theHeight = window.innerHeight;" + vbCrLf)
        csBlock.Append("else if (document.documentElement && document.documentElement.clientHeight)" + vbCrLf)
        csBlock.Append("theHeight = document.documentElement.clientHeight;" + vbCrLf)
        csBlock.Append("else if (document.body) " + vbCrLf)
        csBlock.Append("theHeight = document.body.clientHeight;" + vbCrLf)

        csBlock.Append("var originX, originY;" + vbCrLf)
        ' When innerHeight exists, the origin is the window's screen position plus the browser
        ' chrome, taken as outer minus inner size. Otherwise screenLeft and screenTop are used.
        csBlock.Append("if (window.innerHeight) {" + vbCrLf)
        csBlock.Append("originX = screenX + (window.outerWidth - window.innerWidth);" + vbCrLf)
        csBlock.Append("originY = screenY + (window.outerHeight - window.innerHeight);" + vbCrLf)
        csBlock.Append("}" + vbCrLf)
        csBlock.Append("else {" + vbCrLf)
        csBlock.Append("originX = screenLeft;" + vbCrLf)
        csBlock.Append("originY = screenTop;" + vbCrLf)
        csBlock.Append(" }" + vbCrLf)


        csBlock.Append("var X = theWidth / 2;" + vbCrLf)
        csBlock.Append("var Y = theHeight / 2;" + vbCrLf)

        ' Centres the popup on the client area. Example: a 1000x800 client area at origin (0,100)
        ' with a 400x300 popup gives X=500 and Y=400. Then calcTop = 100 + (400 - 150) = 350 and
        ' calcLeft = 0 + (500 - 200) = 300.
        csBlock.Append("var calcTop= parseInt(originY + (Y - (pHeight / 2)));" + vbCrLf)
        csBlock.Append("var calcLeft= parseInt(originX + (X - (pWidth / 2)));" + vbCrLf)

        Dim attributes_IE As String = ""
        attributes_IE = "dialogHeight:" + pHeight + "px;"
        attributes_IE = attributes_IE + "dialogWidth:" + pWidth + "px;"

        ' The "' + calcTop + '" pieces close and reopen the single-quoted feature string written
        ' later, so the browser joins in the computed position at run time.
        attributes_IE += "dialogTop:' + calcTop + 'px;"
        attributes_IE += "dialogLeft:' + calcLeft + 'px;"


        Dim attributes_FF As String = ""
        attributes_FF = "dialogHeight:" + pHeight + "px;"
        ' The Firefox/Chrome feature string widens the dialog by 50, e.g. "400" becomes "450". Its
        ' top and left values carry no "px".
        attributes_FF = attributes_FF + "dialogWidth:" + (CDbl(pWidth) + CDbl(50)).ToString + "px;"

        attributes_FF += "dialogTop:' + calcTop + ';"
        attributes_FF += "dialogLeft:' + calcLeft + ';"


        Dim attributes_OTHER As String = ""
        attributes_OTHER = "height=" + pHeight + "px,"
        attributes_OTHER = attributes_OTHER + "width=" + pWidth + "px,"
        attributes_OTHER += "top=' + calcTop + ',"
        attributes_OTHER += "left=' + calcLeft + ',"
        attributes_OTHER += "toolbar=no,"
        attributes_OTHER += "directories=no,"
        attributes_OTHER += "status=no,"
        attributes_OTHER += "menubar=no,"
        attributes_OTHER += "scrollbars=no,"
        attributes_OTHER += "modal=yes"


        Dim thePage As String = HttpUtility.JavaScriptStringEncode(pPage)

        ' Selects the feature string. With showModalDialog available, MSIE gets the IE string and
        ' Firefox or Chrome get the FF string. Any other browser, or one without showModalDialog,
        ' uses window.open with comma-separated features.
        csBlock.Append("if (window.showModalDialog) " + vbCrLf)
        csBlock.Append("{" + vbCrLf)

        csBlock.Append("if (navigator.userAgent.indexOf('MSIE') != -1) " + vbCrLf)
        csBlock.Append("{" + vbCrLf)
        csBlock.Append("window.showModalDialog('" & thePage & "',"""", '" & attributes_IE & "')" + vbCrLf)
        csBlock.Append("}" + vbCrLf)
        csBlock.Append("else if (navigator.userAgent.indexOf('Firefox') != -1) " + vbCrLf)
        csBlock.Append("{" + vbCrLf)
        csBlock.Append("window.showModalDialog('" & thePage & "',"""", '" & attributes_FF & "')" + vbCrLf)
        csBlock.Append("}" + vbCrLf)
        csBlock.Append("else if (navigator.userAgent.toLowerCase().indexOf('chrome') > -1) " + vbCrLf)
        csBlock.Append("{" + vbCrLf)
        csBlock.Append("window.showModalDialog('" & thePage & "',"""", '" & attributes_FF & "')" + vbCrLf)
        csBlock.Append("}" + vbCrLf)
        csBlock.Append("else" + vbCrLf)
        csBlock.Append("{" + vbCrLf)
        csBlock.Append("window.open('" & thePage & "',"""",'" & attributes_OTHER & "')" + vbCrLf)
        csBlock.Append("}" + vbCrLf)
        csBlock.Append("}" + vbCrLf)
        csBlock.Append("else" + vbCrLf)
        csBlock.Append("{" + vbCrLf)
        csBlock.Append("window.open('" & thePage & "',"""",'" & attributes_OTHER & "')" + vbCrLf)
        csBlock.Append("}" + vbCrLf)

        csBlock.Append("</script>" + vbCrLf)

        Dim currentPage As Page = DirectCast(HttpContext.Current.CurrentHandler, Page)

        ' The fixed key "ModalWindow" with GetType(JS) allows one popup per request. Later calls
        ' in the same request are ignored.
        If Not currentPage Is Nothing And Not currentPage.ClientScript.IsStartupScriptRegistered("ModalWindow") Then
            currentPage.ClientScript.RegisterStartupScript(GetType(JS), "ModalWindow", csBlock.ToString)
        End If

    End Sub

    Public Shared Sub ScrollElementIntoView(ByVal pClientID As String, ByVal pPage As Page)
        Dim currentPage As Page = DirectCast(HttpContext.Current.CurrentHandler, Page)

        If Not currentPage Is Nothing And Not currentPage.ClientScript.IsClientScriptBlockRegistered("ScrollElementIntoView") Then
            ' Registered as a client script block rather than a startup script. It assigns
            ' window.onload, which replaces any handler set earlier through the same property. The
            ' element is scrolled to and then given focus; a missing id is skipped by the null
            ' check.
            currentPage.ClientScript.RegisterClientScriptBlock(GetType(JS), "ScrollElementIntoView", _
            "<script> " & vbCrLf & vbCrLf & _
     " function ScrollView()" & vbCrLf & vbCrLf & _
     " {" & vbCrLf & _
      " var el = document.getElementById('" & HttpUtility.JavaScriptStringEncode(pClientID) & "')" & vbCrLf & _
       " if (el != null)" & vbCrLf & _
       " { " & vbCrLf & _
        " el.scrollIntoView();" & vbCrLf & _
         " el.focus();" & vbCrLf & _
        " }" & vbCrLf & _
     " }" & vbCrLf & vbCrLf & _
     " window.onload = ScrollView;" & vbCrLf & vbCrLf & _
     " </script>" _
            )
        End If
    End Sub

    Public Shared Sub RegisterHiddenField(ByVal pHiddenName As String, ByVal pHiddenFieldValue As String)
        Dim currentPage As Page = DirectCast(HttpContext.Current.CurrentHandler, Page)
        If currentPage IsNot Nothing Then
            ' When the page has a ScriptManager, the field is registered through it, so it is also
            ' sent during partial-page postbacks. This is the same choice Alert.Show makes.
            Dim sMan As ScriptManager = ScriptManager.GetCurrent(currentPage)
            If sMan Is Nothing Then
                currentPage.ClientScript.RegisterHiddenField(pHiddenName, pHiddenFieldValue)
            Else
                'For those pages that contain scriptmanager control
                ScriptManager.RegisterHiddenField(currentPage, pHiddenName, pHiddenFieldValue)
            End If

        End If
    End Sub

End Class

End Namespace
