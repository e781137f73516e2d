' SQL Server stand-in, not SQL Server: a small TDS 7.4 server on 127.0.0.1 that runs the T-SQL it is sent
' on a local MariaDB. Arguments: port, MariaDB connection string, then script files (batches split on GO
' lines) that run at start.
Module Programa

    Sub Main(args As String())
        For Each fichero In args.Skip(2)
            Using sesion As New Sesion(args(1), "")
                sesion.Eco = True
                sesion.Acceso()
                For Each lote In Regex.Split(File.ReadAllText(fichero), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Try
                        If lote.Trim() <> "" Then sesion.Lote(lote)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                Next
            End Using
        Next
        Dim oyente As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        oyente.Start()
        Console.WriteLine("Escuchando en 127.0.0.1:" & args(0))
        Do
            Dim cliente = oyente.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Atender(cliente, args(1)))
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub

    ' One client connection: one MariaDB session.
    Private Sub Atender(cliente As TcpClient, cadena As String)
        Dim red = cliente.GetStream()
        Dim sesion As New Sesion(cadena, "")
        Try
            Do
                Dim tipo As Byte
                Dim datos = LeerMensaje(red, tipo)
                If datos Is Nothing Then Exit Do
                If tipo = &H12 Then
                    ' PRELOGIN: version 11.0, encryption not supported.
                    Enviar(red, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    Continue Do
                End If
                Dim r As New BinaryReader(New MemoryStream(datos))
                Try
                    Select Case tipo
                        Case &H10
                            ' LOGIN7: the database is the MariaDB database.
                            r.BaseStream.Position = 68
                            Dim inicio = r.ReadUInt16()
                            sesion = New Sesion(cadena, Encoding.Unicode.GetString(datos, inicio, r.ReadUInt16() * 2))
                            sesion.Acceso()
                        Case &H1
                            SaltarCabeceras(r)
                            sesion.Lote(Encoding.Unicode.GetString(datos, CInt(r.BaseStream.Position), datos.Length - CInt(r.BaseStream.Position)))
                        Case &H3
                            SaltarCabeceras(r)
                            sesion.Rpc(r)
                        Case &HE
                            SaltarCabeceras(r)
                            sesion.Transaccion(r)
                        Case &H7
                            sesion.CargaMasiva(r)
                        Case &H6
                            sesion.Done(&H20, 0, 0)
                    End Select
                Catch ex As Exception
                    ' Every failure goes back to the client as error 50000, severity 16, carrying
                    ' only the exception text, unlike SQL Server, which sends each error's own
                    ' number, severity and state.
                    sesion.Mensaje(50000, 16, ex.Message)
                    sesion.Terminar(0, 0, &HFD)
                End Try
                Enviar(red, sesion.Respuesta())
            Loop
        Catch ex As IOException
        Finally
            sesion.Dispose()
            cliente.Close()
        End Try
    End Sub

    ' ALL_HEADERS: its first four bytes give its whole length.
    Private Sub SaltarCabeceras(r As BinaryReader)
        r.BaseStream.Position = r.ReadUInt32()
    End Sub

    ' Joins the packets of one message; Nothing when the client has gone.
    Private Function LeerMensaje(red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not Leer(red, cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not Leer(red, cuerpo) Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Function Leer(red As Stream, b As Byte()) As Boolean
        Dim hecho = 0
        While hecho < b.Length
            Dim n = red.Read(b, hecho, b.Length - hecho)
            If n = 0 Then Return False
            hecho += n
        End While
        Return True
    End Function

    ' Sends a reply as tabular-result packets of at most 4096 bytes.
    Private Sub Enviar(red As Stream, datos As Byte())
        Dim pos = 0, paquete = 1
        Do
            ' Packets stay at 4096 bytes whatever packet size the client asked for in LOGIN7,
            ' unlike SQL Server, which answers in the negotiated size.
            Dim n = Math.Min(4088, datos.Length - pos)
            Dim ultimo = pos + n = datos.Length
            red.Write(New Byte() {4, CByte(If(ultimo, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(paquete And 255), 0}, 0, 8)
            red.Write(datos, pos, n)
            pos += n
            paquete += 1
        Loop Until pos = datos.Length
    End Sub

End Module
