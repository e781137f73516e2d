' Gathers shared helpers: turning database nulls into default strings, integers and dates, quoting
' text as SQL literals, AES encryption and decryption to Base64 text under one module key, and
' joining the messages of an aggregate exception. AESEncrypt and AESDecrypt work as a pair:
' decryption expects exactly the layout that encryption produces, a 16-byte IV followed by the
' ciphertext.
#Region "Librerías"
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
#End Region
Public Module Funciones

#Region "Variables"
    ''' <summary>
    ''' Used by both AES methods. The key is the UTF-8 bytes of this string, so that byte count must
    ''' be a size Aes accepts (16, 24 or 32).
    ''' </summary>
    Private ReadOnly AESKeyString As String = "PLACEHOLDER_AES_KEY_32_BYTES_XXX"
#End Region


#Region "Conversiones"
    Public Function NuloToString(ByVal oValor As Object) As String
        Try
            If IsDBNull(oValor) Then
                Return ""
            Else
                Return oValor
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function NuloToInteger(ByVal oValor As Object) As Integer
        Try
            Dim iValor As Integer = 0
            If IsDBNull(oValor) Then
                Return iValor
            Else
                ' The conversion is late-bound, so a value that cannot convert to Integer raises
                ' an exception, which the Catch rethrows.
                Return oValor
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function NuloToFecha(ByVal oValor As Object) As Date
        Try
            ' Left unassigned, so DBNull yields Date.MinValue.
            Dim dValor As Date
            If IsDBNull(oValor) Then
                Return dValor
            Else
                Return oValor
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function IsBlank(ByVal aValue As Object) As Boolean
        ' OrElse order matters: Nothing is tested before ToString, so a null never reaches
        ' ToString.
        Return ((IsDBNull(aValue)) OrElse (IsNothing(aValue)) OrElse (aValue.ToString = ""))
    End Function


#End Region


#Region "SQL"
    Public Function SQLString(ByVal aValor As Object) As String
        ' Null input yields an empty string rather than NULL, so the caller gets no literal at
        ' all.
        If (aValor Is Nothing) OrElse (aValor Is DBNull.Value) Then
            SQLString = ""
        Else
            ' Doubling each quote keeps the text inside one literal: it's becomes 'it''s'.
            SQLString = "'" & aValor.ToString.Replace("'", "''") & "'"
        End If
    End Function

#End Region

#Region "Encriptacion"
    Public Function AESEncrypt(input As String) As String
        Try
            Dim key As Byte() = Encoding.UTF8.GetBytes(AESKeyString)
            Using aesAlg As Aes = Aes.Create()
                ' Aes.Create generates a random IV on each call. It is reused below as the output
                ' prefix so that AESDecrypt can recover it.
                Using encryptor As ICryptoTransform = aesAlg.CreateEncryptor(key, aesAlg.IV)
                    Using ms As New MemoryStream()
                        Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                            Using sw As New StreamWriter(cs)
                                sw.Write(input)
                            End Using

                            ' Read only after the StreamWriter is closed, which flushes it and
                            ' finalizes the CryptoStream, so ms now holds the padded ciphertext.
                            Dim iv As Byte() = aesAlg.IV
                            Dim encrypted As Byte() = ms.ToArray()
                            ' The result is the IV followed by the ciphertext. For example, 16 IV
                            ' bytes plus 32 ciphertext bytes give 48 bytes before Base64.
                            Dim result As Byte() = New Byte(iv.Length + encrypted.Length - 1) {}
                            Buffer.BlockCopy(iv, 0, result, 0, iv.Length)
                            Buffer.BlockCopy(encrypted, 0, result, iv.Length, encrypted.Length)

                            Return Convert.ToBase64String(result)
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function AESDecrypt(input As String) As String
        Try
            Dim key As Byte() = Encoding.UTF8.GetBytes(AESKeyString)
            Dim bytesEntrada As Byte() = Convert.FromBase64String(input)
            ' Fixed at 16 bytes, the AES block size, matching the prefix written by AESEncrypt.
            ' Decoded input shorter than 16 bytes throws when the ciphertext array is sized.
            Dim iv As Byte() = New Byte(15) {}
            Dim encrypted As Byte() = New Byte(bytesEntrada.Length - iv.Length - 1) {}

            Buffer.BlockCopy(bytesEntrada, 0, iv, 0, iv.Length)
            Buffer.BlockCopy(bytesEntrada, iv.Length, encrypted, 0, bytesEntrada.Length - iv.Length)

            Using aesAlg As Aes = Aes.Create()

                Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor(key, iv)
                    Using ms As New MemoryStream(encrypted)
                        Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                            Using sr As New StreamReader(cs)
                                Return sr.ReadToEnd()
                            End Using
                        End Using
                    End Using
                End Using

            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Excepciones"
    Public Function ExcepcionesAgregadas(ByVal Excepcion As AggregateException) As String
        Dim Mensaje As String = ""

        Try
            For Each e As Exception In Excepcion.InnerExceptions
                ' The first message gets the prefix, and later ones are appended after ". ". For
                ' example, messages A and B give "Error en aplicaciones: A. B". With no inner
                ' exceptions, the result is an empty string.
                Mensaje = IIf(Mensaje = "", "Error en aplicaciones: " & e.Message, Mensaje & ". " & e.Message)
            Next

            Return Mensaje
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Module
