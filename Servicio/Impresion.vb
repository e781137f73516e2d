''' <summary>
''' Imprime o exporta un informe de Crystal Reports con la conexión del servicio
''' </summary>
Public Class Impresion

    Private ReadOnly _Conexion As String

    Public Sub New(ByVal Conexion As String)
        _Conexion = Conexion
    End Sub

    ''' <summary>
    ''' La petición es "fichero del informe[|impresora]": con impresora se imprime en ella; sin ella se exporta
    ''' a un PDF en la carpeta temporal
    ''' </summary>
    Public Function ImprimirAPI(ByVal strPath As String) As CrystalResultadoImpresion
        Dim Resultado As New CrystalResultadoImpresion
        Dim Informe As New ReportDocument
        Try
            Dim Partes As String() = strPath.Split("|"c)
            Dim Datos As New Data.SqlClient.SqlConnectionStringBuilder(_Conexion)
            Informe.Load(Partes(0))
            Informe.SetDatabaseLogon(Datos.UserID, Datos.Password, Datos.DataSource, Datos.InitialCatalog)
            If Partes.Length > 1 AndAlso Partes(1) <> "" Then
                Informe.PrintOptions.PrinterName = Partes(1)
                Informe.PrintToPrinter(1, False, 0, 0)
                Resultado.InformacionReport = "Informe " & Partes(0) & " impreso en " & Partes(1)
            Else
                Resultado.FicheroExportado = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
                Informe.ExportToDisk(ExportFormatType.PortableDocFormat, Resultado.FicheroExportado)
            End If
            Resultado.OK = True
        Catch ex As Exception
            Resultado.OK = False
            Resultado.MensajeError = ex.Message
        Finally
            Informe.Close()
        End Try
        Return Resultado
    End Function

End Class

Public Class CrystalResultadoImpresion
    Public Property OK As Boolean
    Public Property FicheroExportado As String
    Public Property InformacionReport As String
    Public Property MensajeError As String
End Class
