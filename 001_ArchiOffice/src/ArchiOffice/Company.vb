Namespace ArchiOffice
''' <summary>
''' The firm. Pages use this type only as the key of the client scripts they register after saving
''' the firm's settings.
''' </summary>
Public Class Company
End Class
End Namespace
