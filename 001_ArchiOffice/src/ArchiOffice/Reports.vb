Namespace ArchiOffice
''' <summary>
''' The report centre. The list pages use this type only as the key of the client script that opens
''' a prepared report in the report viewer window.
''' </summary>
Public Class Reports
End Class
End Namespace
