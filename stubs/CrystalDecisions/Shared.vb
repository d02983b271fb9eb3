' Stand-in for CrystalDecisions.Shared (SAP Crystal Reports for .NET, not served here): the log-on, page and
' export option types and the enum values the project's report code uses.
Namespace CrystalDecisions.[Shared]

    Public Enum ExportFormatType
        RichText = 2
        PortableDocFormat = 5
        CharacterSeparatedValues = 11
    End Enum

    Public Enum ExportDestinationType
        DiskFile = 1
    End Enum

    Public Enum CsvExportSectionsOption
        ExportIsolated = 2
    End Enum

    Public Enum PaperSize
        PaperLetter = 1
        PaperA4 = 9
    End Enum

    Public Enum PaperOrientation
        Portrait = 1
        Landscape = 2
    End Enum

    Public Enum ReportObjectKind
        SubreportObject = 9
    End Enum

    Public Class ConnectionInfo
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
    End Class

    Public Class TableLogOnInfos
        Inherits Collection(Of TableLogOnInfo)
    End Class

    ''' <summary>Page margins in twips (1/1440 inch).</summary>
    Public Class PageMargins
        Public Property leftMargin As Integer
        Public Property topMargin As Integer
        Public Property rightMargin As Integer
        Public Property bottomMargin As Integer
    End Class

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class ExportOptions
        Public Property ExportFormatType As ExportFormatType
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportDestinationOptions As Object
        Public Property FormatOptions As Object

        Public Shared Function CreateDiskFileDestinationOptions() As DiskFileDestinationOptions
            Return New DiskFileDestinationOptions
        End Function
    End Class

End Namespace
