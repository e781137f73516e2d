' Crystal Reports stand-in, not Crystal Reports: a report renderer can't be had here. Load checks that the
' report file exists; printing does nothing; ExportToDisk writes a small text file naming the report and its
' logon, in place of the rendered document.
Namespace CrystalReports.Engine

    Public Class ReportDocument
        Public ReadOnly Property PrintOptions As New PrintOptions
        Private Informe, Acceso As String

        Public Sub Load(filename As String)
            If Not File.Exists(filename) Then Throw New FileNotFoundException("Load report failed: " & filename, filename)
            Informe = filename
        End Sub

        Public Sub SetDatabaseLogon(user As String, password As String, server As String, database As String)
            Acceso = user & "@" & server & "/" & database
        End Sub

        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
        End Sub

        Public Sub ExportToDisk(formatType As [Shared].ExportFormatType, fileName As String)
            File.WriteAllText(fileName, "Report " & Informe & vbLf & "Logon " & Acceso & vbLf)
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String
    End Class

End Namespace

Namespace [Shared]
    Public Enum ExportFormatType
        PortableDocFormat
    End Enum
End Namespace
