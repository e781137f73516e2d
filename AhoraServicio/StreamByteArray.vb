''' <summary>
''' Bytes sobre el pipe: cuatro bytes de longitud (orden de BitConverter) y después los bytes
''' </summary>
Public Class StreamByteArray
    Private ReadOnly ioStream As Stream

    Public Sub New(ByVal ioStream As Stream)
        Me.ioStream = ioStream
    End Sub

    Public Function WriteByteArray(ByVal outBytes As Byte()) As Integer
        ioStream.Write(BitConverter.GetBytes(outBytes.Length), 0, 4)
        ioStream.Write(outBytes, 0, outBytes.Length)
        ioStream.Flush()
        Return outBytes.Length + 4
    End Function
End Class
