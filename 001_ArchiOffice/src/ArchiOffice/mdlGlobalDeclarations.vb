' Holds application-wide settings and text in one module, so every page and class in the namespace
' reads them without creating an object. Ready-made HTML notice boxes for denied access, empty
' lists and unavailable features are built once, when the module is first used. Number, currency,
' date and time format fields start empty and are filled by other code before formatting relies on
' them. Declarations for the Windows INI profile functions let code read and write settings files.
' The update and news addresses come from web.config and fall back to built-in values.
Namespace ArchiOffice
''' <summary>
''' Module members are shared by the whole process, so in a web application a value assigned during
''' one request is seen by every other request and user until it is changed again.
''' </summary>
Module mdlGlobalDeclarations
	''CREATE GLOBAL VARIABLES HERE - ERROR HANDLING
	Public gb_SessionTimeOutFlag As Boolean = False
	''' <summary>
	''' Nothing until some code assigns it, so readers should expect a null reference.
	''' </summary>
	Public gs_SessionExpireMessage As String
	Public gs_SessionExpireMessageRoot As String
	''' <summary>
	''' Same box as the next field, except that the icon path has no leading "../", so it resolves
	''' for pages at the site root rather than for pages one folder down.
	''' </summary>
	Public gs_SecurityPermissionMessageRoot As String = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:420px;left:250px;color: #00529B;background-color: #BDE5F8;background-image: url(""imagescss/AlertIcons/info.png"");'><center>You do not have permission to access this page<br>Please contact your System Administrator.<br></center></div>"
	Public gs_SecurityPermissionMessage As String = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:420px;left:250px;color: #00529B;background-color: #BDE5F8;background-image: url(""../imagescss/AlertIcons/info.png"");'><center>You do not have permission to access this page<br>Please contact your System Administrator.<br></center></div>"

	'CREATE GLOBAL VARIABLES FOR NO RECORD MESSAGE...
	Public gs_NoRecordMessage As String = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:420px;left:250px;color: #00529B;background-color: #BDE5F8;background-image: url(""../imagescss/AlertIcons/info.png"");'><center>There are no records for this module.<br></center></div>"

	'CREATE GLOBAL VARIABLES FOR PRODUCT FLAVOR PERMISSION MESSAGE...
    Public gs_ProdFlavorPermissionMessage As String = "<div style='font-family:""Trebuchet MS"", Arial, Helvetica, sans-serif; font-size: 13px; border: 1px solid;margin: 10px 0px;padding: 25px 25px 20px 60px;background-repeat: no-repeat;background-position: 10px center;position:absolute;top:80px;width:420px;left:250px;color: #00529B;background-color: #BDE5F8;background-image: url(""../imagescss/AlertIcons/info.png"");'><center>This feature is not available in ArchiOffice" + TimeLockRegLic.gs_ProdFlavorFullName + "<br></center></div>"

    'CREATING GLOBAL VARIABLE FOR DECIMAL PLACE
    Public gs_NumberFormat As String = ""
    ''' <summary>
    ''' Each of these format strings starts empty, so formatting that reads one before it is
    ''' assigned gets an empty string.
    ''' </summary>
    Public gs_CurrencyFormat As String = ""
    Public gs_decChar As String = ""
    Public gs_decGroupSep As String = ""
    Public gs_decCurrSym As String = ""
    Public gs_DecimalSeparator As String = ""
    Public gs_DateSeparator As String = ""
    Public gs_dateFormat As String = ""
    Public gs_TimeSeparator As String = ""
    ''' <summary>
    ''' An Integer with no initializer, so it is 0 until assigned.
    ''' </summary>
    Public gs_DecimalPlaces As Integer
    ''' <summary>
    ''' Nothing until assigned, so passing it to a formatting call before then gives no custom
    ''' format information.
    ''' </summary>
    Public gs_BQNumberFormatInfo As System.Globalization.NumberFormatInfo

    ''CREATING GLOBAL VARIABLES FOR INI READ AND WRITE APIs
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Integer key overload: passing 0 sends the API a null key, which fills the buffer with every
    ''' key name in the section, each followed by a null character. As with the string overload, the
    ''' caller must pre-size lpReturnedString to nSize characters, and the result is the count
    ''' copied.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As Integer, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Integer overload for deletions: a 0 key removes the whole section, and a 0 value removes
    ''' just the named key.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As Integer, ByVal lpString As Integer, ByVal lpFileName As String) As Integer

    '******************************************************************************************************************************************************
    'CREATE GLOBAL VARIABLE FOR PRODUCT MODE...
    '******************************************************************************************************************************************************
    Public gs_ProductMode As String = "ArchiOffice"

    'CREATING GLOBAL VARIABLE FOR CHECK FOR UPDATE URL 
    ''' <summary>
    ''' The update server's files come from web.config appSettings gs_PatchUpdateURL and gc_NewsURL,
    ''' else from the addresses below.
    ''' </summary>
    Public gs_PatchUpdateURL As String = If(ConfigurationManager.AppSettings("gs_PatchUpdateURL"), "http://www.updates.example/UserService/AO2013Updates.txt")
    ''' <summary>
    ''' Only a missing appSettings key falls back to the built-in address, because If returns the
    ''' config value whenever it is not Nothing, so an empty value in web.config leaves the field
    ''' empty.
    ''' </summary>
    Public gc_NewsURL As String = If(ConfigurationManager.AppSettings("gc_NewsURL"), "http://www.updates.example/userservice/ao2013_news.txt")

End Module
End Namespace
