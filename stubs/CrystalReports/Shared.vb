' Plain stand-in for the CrystalDecisions.Shared types of Crystal Reports; it is not the real
' library. Only the enumerations and option types the web application uses: logon information is
' kept as given (the stand-in reads its data from the data source handed to SetDataSource, so it
' never logs on), print options are kept and not applied, export options name the format and the
' file for ReportDocument.Export.

Namespace CrystalDecisions.Shared

    Public Class ConnectionInfo
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo()
    End Class

    ''' <summary>A list of table logons; the web application only creates it.</summary>
    Public Class TableLogOnInfos
        Inherits System.Collections.ObjectModel.Collection(Of TableLogOnInfo)
    End Class

    ''' <summary>Page margins in twips.</summary>
    Public Structure PageMargins
        Public leftMargin As Integer
        Public topMargin As Integer
        Public rightMargin As Integer
        Public bottomMargin As Integer
    End Structure

    Public Enum PaperSize
        PaperLetter = 1
        PaperA4 = 9
    End Enum

    Public Enum PaperOrientation
        Portrait = 1
    End Enum

    Public Enum ReportObjectKind
        SubreportObject = 5
    End Enum

    Public Enum ExportFormatType
        RichText = 2
        PortableDocFormat = 5
        ExcelRecord = 8
        CharacterSeparatedValues = 10
    End Enum

    Public Enum ExportDestinationType
        DiskFile = 1
    End Enum

    Public Enum CsvExportSectionsOption
        DoNotExport = 2
    End Enum

    ''' <summary>Kept and not used: the CSV export writes the selected rows only.</summary>
    Public Class CharacterSeparatedValuesFormatOptions
        Public Property ReportSectionsOption As CsvExportSectionsOption
    End Class

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String = ""
    End Class

    ''' <summary>What ReportDocument.Export writes and where: only a disk file is supported.</summary>
    Public Class ExportOptions
        Public Property ExportFormatType As ExportFormatType
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportDestinationOptions As Object
        ''' <summary>Kept and not used: the export is plain text whatever the options.</summary>
        Public Property FormatOptions As Object

        Public Shared Function CreateDiskFileDestinationOptions() As DiskFileDestinationOptions
            Return New DiskFileDestinationOptions()
        End Function
    End Class

End Namespace
