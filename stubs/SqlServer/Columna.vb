' Part of the SQL Server stand-in: a column's TDS type, and its values read and written in TDS.
Public Class Columna
    Public Nombre As String
    Public Tipo As Byte
    Public Largo As Integer
    Public Escala As Byte

    Private Shared ReadOnly Intercalacion As Byte() = {9, 4, &HD0, 0, &H34}
    Private Shared ReadOnly Base As New Date(1900, 1, 1)

    ' Nullable TDS type for a .NET type: INTN, BITN, DECIMALN, FLTN, DATETIMN, BIGVARBIN or NVARCHAR.
    Public Shared Function De(nombre As String, t As Type, Optional escala As Integer = 0) As Columna
        Dim c As New Columna With {.Nombre = nombre, .Tipo = &H26, .Escala = CByte(escala)}
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16 : c.Largo = 2
            Case TypeCode.UInt16, TypeCode.Int32 : c.Largo = 4
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : c.Largo = 8
            Case TypeCode.Boolean : c.Tipo = &H68 : c.Largo = 1
            Case TypeCode.Decimal : c.Tipo = &H6A : c.Largo = 17
            Case TypeCode.Single, TypeCode.Double : c.Tipo = &H6D : c.Largo = 8
            Case TypeCode.DateTime : c.Tipo = &H6F : c.Largo = 8
            Case Else : c.Tipo = If(t Is GetType(Byte()), &HA5, &HE7) : c.Largo = 8000
        End Select
        Return c
    End Function

    Public Sub EscribirTipo(w As BinaryWriter)
        w.Write(Tipo)
        Select Case Tipo
            Case &HA5 : w.Write(CUShort(Largo))
            Case &HE7 : w.Write(CUShort(Largo)) : w.Write(Intercalacion)
            ' Precision is always declared as 38 here, whereas SQL Server sends the column's own
            ' precision; only the scale comes from the column.
            Case &H6A : w.Write(CByte(17)) : w.Write(CByte(38)) : w.Write(Escala)
            Case Else : w.Write(CByte(Largo))
        End Select
    End Sub

    Public Sub EscribirValor(w As BinaryWriter, v As Object)
        If v Is Nothing OrElse IsDBNull(v) Then
            If Largo = 8000 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case Tipo
            Case &H26
                w.Write(CByte(Largo))
                Select Case Largo
                    Case 2 : w.Write(Convert.ToInt16(v))
                    Case 4 : w.Write(Convert.ToInt32(v))
                    Case Else : w.Write(Convert.ToInt64(v))
                End Select
            Case &H68 : w.Write(CByte(1)) : w.Write(Convert.ToBoolean(v))
            Case &H6D : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
            Case &H6F
                Dim d = Convert.ToDateTime(v)
                w.Write(CByte(8)) : w.Write(CInt((d.Date - Base).TotalDays)) : w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case &H6A
                Dim d = Convert.ToDecimal(v)
                Dim partes = Decimal.GetBits(Decimal.Round(Math.Abs(d) * CDec(10 ^ Escala)))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1)))
                w.Write(partes(0)) : w.Write(partes(1)) : w.Write(partes(2)) : w.Write(0)
            Case Else
                ' NVARCHAR values that MariaDB gives as bytes are UTF-8 text.
                Dim b = If(Tipo = &HA5, CType(v, Byte()), Encoding.Unicode.GetBytes(If(TypeOf v Is Byte(), Encoding.UTF8.GetString(CType(v, Byte())), v.ToString())))
                ' Text or binary longer than 8000 bytes is cut to its first 8000 here, whereas SQL
                ' Server sends such max values whole, in PLP chunks.
                w.Write(CUShort(Math.Min(b.Length, 8000))) : w.Write(b, 0, Math.Min(b.Length, 8000))
        End Select
    End Sub

    ' TYPE_INFO as the client sends it in RPC parameters and bulk-load metadata.
    Public Shared Function Leer(r As BinaryReader) As Columna
        Dim c As New Columna With {.Tipo = r.ReadByte()}
        Select Case c.Tipo
            Case &HA5, &HAD : c.Largo = r.ReadUInt16()
            Case &HA7, &HAF, &HE7, &HEF : c.Largo = r.ReadUInt16() : r.ReadBytes(5)
            Case &H6A, &H6C : c.Largo = r.ReadByte() : r.ReadByte() : c.Escala = r.ReadByte()
            Case Else : c.Largo = r.ReadByte()
        End Select
        Return c
    End Function

    Public Function LeerValor(r As BinaryReader) As Object
        Select Case Tipo
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                Dim n = r.ReadUInt16()
                If n = UShort.MaxValue Then Return DBNull.Value
                Dim b = r.ReadBytes(n)
                Select Case Tipo
                    Case &HA5, &HAD : Return b
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(b)
                    ' This stub always decodes non-Unicode text as code page 1252 and ignores the
                    ' collation skipped when the type was read; SQL Server uses the collation's
                    ' code page.
                    Case Else : Return Encoding.GetEncoding(1252).GetString(b)
                End Select
        End Select
        Dim largo = r.ReadByte()
        If largo = 0 Then Return DBNull.Value
        Select Case Tipo
            Case &H68 : Return r.ReadByte() <> 0
            Case &H6D : Return If(largo = 4, r.ReadSingle(), r.ReadDouble())
            Case &H6F
                If largo = 4 Then Return Base.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                Return Base.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
            Case &H6A, &H6C
                Dim positivo = r.ReadByte() = 1
                Dim partes(3) As Integer
                For i = 0 To (largo - 1) \ 4 - 1 : partes(i) = r.ReadInt32() : Next
                Return New Decimal(partes(0), partes(1), partes(2), Not positivo, Escala)
            Case Else
                Select Case largo
                    Case 1 : Return r.ReadByte()
                    Case 2 : Return r.ReadInt16()
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
        End Select
    End Function

End Class
