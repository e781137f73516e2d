''' <summary>
''' Checks the shared helper functions: nulls converted to defaults, blank detection, quoting
''' strings for SQL, an AES round trip, and joining the messages of an AggregateException.
''' </summary>
Public Class FuncionesTests

    <Fact>
    Public Sub ConversionesDeNulos()
        Assert.Equal("", NuloToString(DBNull.Value))
        Assert.Equal("a", NuloToString("a"))
        Assert.Equal(0, NuloToInteger(DBNull.Value))
        Assert.Equal(7, NuloToInteger(7))
        ' New Date is the default Date, so a null date becomes that value rather than raising an
        ' error.
        Assert.Equal(New Date, NuloToFecha(DBNull.Value))
        Assert.True(IsBlank(Nothing))
        Assert.True(IsBlank(DBNull.Value))
        Assert.True(IsBlank(""))
        Assert.False(IsBlank(0))
    End Sub

    <Fact>
    Public Sub SQLStringDoblaLasComillas()
        ' The value is wrapped in quotes and its inner quote doubled, but Nothing gives an empty
        ' string with no quotes at all.
        Assert.Equal("'it''s'", SQLString("it's"))
        Assert.Equal("", SQLString(Nothing))
    End Sub

    <Fact>
    Public Sub AESIdaYVuelta()
        Dim cifrado As String = AESEncrypt("abc")
        ' 44 Base64 characters encode 32 bytes of ciphertext.
        Assert.Equal(44, cifrado.Length)
        Assert.Equal("abc", AESDecrypt(cifrado))
        Assert.ThrowsAny(Of Exception)(Function() AESDecrypt(Convert.ToBase64String(New Byte(7) {})))
    End Sub

    <Fact>
    Public Sub ExcepcionesAgregadasUneLosMensajes()
        Dim agregada As New AggregateException(New Exception("A"), New Exception("B"))
        ' Messages follow a fixed prefix and are joined with ". ", while an empty aggregate yields
        ' an empty string.
        Assert.Equal("Error en aplicaciones: A. B", ExcepcionesAgregadas(agregada))
        Assert.Equal("", ExcepcionesAgregadas(New AggregateException()))
    End Sub

End Class
