Namespace ArchiOffice

''' <summary>
''' The product licence. The licensed edition decides which parts of the dashboard show ("ENTERPRISE"
''' and "BASIC" open their parts). No licence is installed on this machine and none is made here, so
''' the edition stays "" and the licensed parts stay closed: no key or setting turns them on.
''' </summary>
Module TimeLockRegLic

    ''' <summary>
    ''' The licensed edition's full name; "" without a licence, never Nothing.
    ''' </summary>
    Public gs_ProdFlavorFullName As String = ""

End Module

End Namespace
