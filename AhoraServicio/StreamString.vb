''' <summary>
''' Cadenas sobre el pipe: dos bytes de longitud (el alto primero) y después los bytes UTF-16
''' </summary>
Public Class StreamString
    Private ReadOnly ioStream As Stream

    Public Sub New(ByVal ioStream As Stream)
        Me.ioStream = ioStream
    End Sub

    Public Function ReadString() As String
        Dim Longitud As Integer = ioStream.ReadByte() * 256 + ioStream.ReadByte()
        Return Encoding.Unicode.GetString(New BinaryReader(ioStream).ReadBytes(Longitud))
    End Function

    Public Function WriteString(ByVal outString As String) As Integer
        Dim Bytes As Byte() = Encoding.Unicode.GetBytes(outString)
        Dim Longitud As Integer = Math.Min(Bytes.Length, UShort.MaxValue)
        ioStream.WriteByte(CByte(Longitud \ 256))
        ioStream.WriteByte(CByte(Longitud And 255))
        ioStream.Write(Bytes, 0, Longitud)
        ioStream.Flush()
        Return Longitud + 2
    End Function
End Class
