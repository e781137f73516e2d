' Part of the SQL Server stand-in: one client's session. It runs T-SQL on its own MariaDB connection and
' writes the reply's TDS tokens. Statements are split on ";" outside quotes; @name is a MariaDB user
' variable; CREATE PROCEDURE, PRINT, RAISERROR, @@trancount and SqlBulkCopy's requests are answered here.
Public Class Sesion
    Implements IDisposable

    ''' <summary>
    ''' Procedures live only in this process's memory. They are shared by every session whatever its
    ''' database and are lost at exit; SQL Server stores them in each database.
    ''' </summary>
    Private Shared ReadOnly Procedimientos As New ConcurrentDictionary(Of String, Procedimiento)(StringComparer.OrdinalIgnoreCase)
    Private Shared Transacciones As Long
    Private Const Opciones As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Private ReadOnly Cadena As MySqlConnectionStringBuilder
    Private Conexion As MySqlConnection
    Private ReadOnly Salida As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Salida)
    Private IdTransaccion As Long
    Private TablaMasiva As String
    Private Fallo As Boolean
    Public Eco As Boolean

    Public Sub New(cadena As String, baseDatos As String)
        Me.Cadena = New MySqlConnectionStringBuilder(cadena) With {.AllowUserVariables = True}
        If baseDatos <> "" Then Me.Cadena.Database = baseDatos
    End Sub

    ' LOGINACK (TDS 7.4), the database, packet size and collation, DONE.
    Public Sub Acceso()
        Conexion = New MySqlConnection(Cadena.ConnectionString)
        Conexion.Open()
        Token(&HAD, Sub()
                        W.Write(CByte(1)) : W.Write(New Byte() {&H74, 0, 0, 4})
                        BVarchar("SqlServer stand-in") : W.Write(New Byte() {11, 0, 0, 0})
                    End Sub)
        Entorno(1, Conexion.Database)
        ' The packet size is announced as 4096 whatever size LOGIN7 asked for, whereas SQL Server
        ' grants the client's requested size.
        Entorno(4, "4096")
        Token(&HE3, Sub() W.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0}))
        Done(0, 0, 0)
    End Sub

    Public Function Respuesta() As Byte()
        Dim datos = Salida.ToArray()
        Salida.SetLength(0)
        Return datos
    End Function

    Public Sub Lote(texto As String)
        Dim m = Regex.Match(texto, "^\s*CREATE\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bAS\b(.*)$", Opciones)
        If m.Success Then
            Procedimientos(m.Groups(1).Value) = New Procedimiento(m.Groups(2).Value, m.Groups(3).Value)
        Else
            Cuerpo(texto, &HFD)
        End If
        Terminar(0, 0, &HFD)
    End Sub

    Private Sub Cuerpo(texto As String, tokenDone As Byte)
        For Each s As Match In Regex.Matches(texto, "(?:'(?:[^']|'')*'|[^;'])+")
            If s.Value.Trim() <> "" AndAlso Not Sentencia(s.Value, tokenDone) Then Exit For
        Next
    End Sub

    ' Runs one statement; False when MariaDB refused it, which ends the batch.
    Private Function Sentencia(sql As String, tokenDone As Byte) As Boolean
        ' This stub gives @@trancount as 1 only while a transaction begun by a transaction-manager
        ' request is open, and 0 otherwise; SQL Server counts nesting and also counts T-SQL BEGIN
        ' TRANSACTION.
        sql = Regex.Replace(sql, "@@trancount", If(IdTransaccion = 0, "0", "1"), RegexOptions.IgnoreCase)
        Dim m = Regex.Match(sql, "^\s*PRINT\s+N?'((?:[^']|'')*)'\s*$", Opciones)
        If m.Success Then
            Mensaje(0, 0, m.Groups(1).Value.Replace("''", "'"))
            Return True
        End If
        ' The state argument is matched but not kept, so every message carries state 1. A
        ' RAISERROR with substitution arguments does not match this pattern and goes on to
        ' MariaDB.
        m = Regex.Match(sql, "^\s*RAISERROR\s*\(\s*N?'((?:[^']|'')*)'\s*,\s*(\d+)\s*,\s*\d+\s*\)\s*$", Opciones)
        If m.Success Then
            Mensaje(50000, CByte(m.Groups(2).Value), m.Groups(1).Value.Replace("''", "'"))
            Return True
        End If
        m = Regex.Match(sql, "^\s*insert bulk\s+(\S+)", Opciones)
        If m.Success Then
            ' Only the table name is kept from insert bulk; its column list and WITH options are
            ' ignored.
            TablaMasiva = m.Groups(1).Value.Replace("[", "").Replace("]", "")
            Done(1, 0, 0, tokenDone)
            Return True
        End If
        Try
            ' SqlBulkCopy asks for the table's columns, then one collation row for each.
            m = Regex.Match(sql, "SET FMTONLY ON (.*) SET FMTONLY OFF exec \S*sp_tablecollations_100", Opciones)
            If m.Success Then
                Dim columnas = Consulta(m.Groups(1).Value.Replace("[", "").Replace("]", "") & " LIMIT 0")
                Resultado(columnas, tokenDone)
                Dim intercalaciones As New DataTable
                For Each n In {"colid", "name", "tds_collation", "collation_name"}
                    intercalaciones.Columns.Add(n, If(n = "colid", GetType(Integer), GetType(String)))
                Next
                For Each c As DataColumn In columnas.Columns
                    intercalaciones.Rows.Add(c.Ordinal + 1, c.Caption)
                Next
                Resultado(intercalaciones, tokenDone)
                Return True
            End If
            Using cmd As New MySqlCommand(sql, Conexion), rd = cmd.ExecuteReader()
                Dim filas = False
                Do While rd.FieldCount > 0
                    Resultado(Tabla(rd), tokenDone)
                    filas = True
                    If Not rd.NextResult() Then Exit Do
                Loop
                If Not filas Then Done(&H11, 0, Math.Max(rd.RecordsAffected, 0), tokenDone)
            End Using
            ' MariaDB's warnings become INFO messages; its notes are dropped.
            For Each aviso As DataRow In Consulta("SHOW WARNINGS").Rows
                If aviso(0).ToString() <> "Note" Then Mensaje(CInt(aviso(1)), 10, aviso(2).ToString())
            Next
            Return True
        Catch ex As MySqlException
            Mensaje(ex.Number, 16, ex.Message)
            Done(3, 0, 0, tokenDone)
            Return False
        End Try
    End Function

    Private Function Consulta(sql As String) As DataTable
        Using cmd As New MySqlCommand(sql, Conexion), rd = cmd.ExecuteReader()
            Return Tabla(rd)
        End Using
    End Function

    ' The reader's current result; each column's name is its Caption, so names may repeat.
    Private Function Tabla(rd As MySqlDataReader) As DataTable
        Dim dt As New DataTable
        Dim esquema = rd.GetSchemaTable()
        For i = 0 To rd.FieldCount - 1
            Dim c = dt.Columns.Add(Nothing, rd.GetFieldType(i))
            c.Caption = rd.GetName(i)
            If Not IsDBNull(esquema.Rows(i)("NumericScale")) Then c.ExtendedProperties("Escala") = esquema.Rows(i)("NumericScale")
        Next
        While rd.Read()
            Dim v(rd.FieldCount - 1) As Object
            rd.GetValues(v)
            dt.Rows.Add(v)
        End While
        Return dt
    End Function

    ' COLMETADATA, one ROW a row, DONE with the row count.
    Private Sub Resultado(dt As DataTable, tokenDone As Byte)
        Dim columnas = dt.Columns.Cast(Of DataColumn).Select(Function(c) Columna.De(c.Caption, c.DataType, If(c.ExtendedProperties("Escala"), 0))).ToList()
        W.Write(CByte(&H81)) : W.Write(CUShort(columnas.Count))
        For Each c In columnas
            W.Write(0) : W.Write(CUShort(5)) : c.EscribirTipo(W) : BVarchar(c.Nombre)
        Next
        For Each fila As DataRow In dt.Rows
            W.Write(CByte(&HD1))
            For i = 0 To columnas.Count - 1
                columnas(i).EscribirValor(W, fila(i))
            Next
        Next
        Done(&H11, &HC1, dt.Rows.Count, tokenDone)
    End Sub

    Public Sub Rpc(r As BinaryReader)
        Dim largo = r.ReadUInt16()
        Dim nombre = If(largo = UShort.MaxValue, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(largo * 2)))
        r.ReadUInt16()
        Dim valores As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim parametro = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            valores(parametro) = Columna.Leer(r).LeerValor(r)
        End While
        nombre = nombre.Split("."c).Last().Trim("["c, "]"c)
        Dim p As Procedimiento = Nothing
        If nombre.Equals("sp_procedure_params_100_managed", StringComparison.OrdinalIgnoreCase) Then
            Procedimientos.TryGetValue(valores("@procedure_name").ToString(), p)
            Resultado(Parametros(p), &HFF)
        ElseIf Procedimientos.TryGetValue(nombre, p) Then
            Llamar(p, valores)
        Else
            Mensaje(2812, 16, "Could not find stored procedure '" & nombre & "'.")
        End If
        Terminar(0, 0, &HFE)
    End Sub

    ' The rows that SqlCommandBuilder.DeriveParameters reads, @RETURN_VALUE first; none for an unknown procedure.
    Private Function Parametros(p As Procedimiento) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("PARAMETER_NAME", GetType(String))
        For Each n In {"PARAMETER_TYPE", "MANAGED_DATA_TYPE", "CHARACTER_MAXIMUM_LENGTH", "NUMERIC_PRECISION", "NUMERIC_SCALE"}
            dt.Columns.Add(n, If(n.StartsWith("CHAR"), GetType(Integer), GetType(Short)))
        Next
        If p Is Nothing Then Return dt
        dt.Rows.Add("@RETURN_VALUE", 4, SqlDbType.Int, DBNull.Value, 10, 0)
        For Each a In p.Parametros
            dt.Rows.Add(a.Nombre, If(a.Salida, 2, 1), a.Tipo, If(a.Largo > 0, a.Largo, DBNull.Value), a.Precision, a.Escala)
        Next
        Return dt
    End Function

    ' Sets the parameters as user variables, runs the body, then RETURNSTATUS and one RETURNVALUE an output.
    Private Sub Llamar(p As Procedimiento, valores As Dictionary(Of String, Object))
        If p.Parametros.Count > 0 Then
            Using cmd As New MySqlCommand("SET " & String.Join(", ", p.Parametros.Select(Function(a, i) a.Nombre & " = @__" & i)), Conexion)
                For i = 0 To p.Parametros.Count - 1
                    Dim v As Object = DBNull.Value
                    valores.TryGetValue(p.Parametros(i).Nombre, v)
                    cmd.Parameters.AddWithValue("@__" & i, v)
                Next
                cmd.ExecuteNonQuery()
            End Using
        End If
        Cuerpo(p.Cuerpo, &HFF)
        If Fallo Then Return
        ' The return status is always 0, whereas SQL Server sends the value of the procedure's
        ' RETURN.
        W.Write(CByte(&H79)) : W.Write(0)
        Dim salidas = p.Parametros.Where(Function(a) a.Salida).ToList()
        If salidas.Count = 0 Then Return
        Dim fila = Consulta("SELECT " & String.Join(", ", salidas.Select(Function(a) a.Nombre))).Rows(0)
        For i = 0 To salidas.Count - 1
            Dim c = salidas(i).Columna
            W.Write(CByte(&HAC)) : W.Write(CUShort(p.Parametros.IndexOf(salidas(i)) + 1)) : BVarchar(c.Nombre)
            W.Write(CByte(1)) : W.Write(0) : W.Write(CUShort(0)) : c.EscribirTipo(W) : c.EscribirValor(W, fila(i))
        Next
    End Sub

    ' Transaction manager request: begin (with its isolation level), commit or rollback.
    Public Sub Transaccion(r As BinaryReader)
        Dim peticion = r.ReadUInt16()
        If peticion = 5 Then
            Dim nivel = r.ReadByte()
            ' In TDS, isolation level 5 is snapshot; this stub runs it as SERIALIZABLE.
            If nivel > 0 Then Ejecutar("SET TRANSACTION ISOLATION LEVEL " & {"", "READ UNCOMMITTED", "READ COMMITTED", "REPEATABLE READ", "SERIALIZABLE", "SERIALIZABLE"}(nivel))
            Ejecutar("START TRANSACTION")
            IdTransaccion = Interlocked.Increment(Transacciones)
            Token(&HE3, Sub()
                            W.Write(New Byte() {8, 8}) : W.Write(IdTransaccion) : W.Write(CByte(0))
                        End Sub)
        ElseIf peticion = 7 OrElse peticion = 8 Then
            ' Commit and rollback read nothing more of the request; its transaction name and its
            ' flag to begin a new transaction at once are ignored, unlike SQL Server.
            Ejecutar(If(peticion = 7, "COMMIT", "ROLLBACK"))
            Token(&HE3, Sub()
                            W.Write(New Byte() {CByte(peticion + 2), 0, 8}) : W.Write(IdTransaccion)
                        End Sub)
            IdTransaccion = 0
        End If
        ' Any other request type, such as a savepoint, changes nothing and gets only this DONE.
        Done(0, 0, 0)
    End Sub

    Private Sub Ejecutar(sql As String)
        Using cmd As New MySqlCommand(sql, Conexion)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Bulk load after "insert bulk": COLMETADATA, then ROW tokens, inserted into the table one by one.
    Public Sub CargaMasiva(r As BinaryReader)
        r.ReadByte()
        Dim columnas As New List(Of Columna)
        For i = 1 To r.ReadUInt16()
            r.ReadUInt32() : r.ReadUInt16()
            Dim c = Columna.Leer(r)
            c.Nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            columnas.Add(c)
        Next
        Dim sql = "INSERT INTO " & TablaMasiva & " (" & String.Join(", ", columnas.Select(Function(c) c.Nombre)) & ") VALUES (" & String.Join(", ", columnas.Select(Function(c, i) "@__" & i)) & ")"
        Dim filas = 0
        Try
            While r.ReadByte() = &HD1
                Using cmd As New MySqlCommand(sql, Conexion)
                    For i = 0 To columnas.Count - 1
                        cmd.Parameters.AddWithValue("@__" & i, columnas(i).LeerValor(r))
                    Next
                    filas += cmd.ExecuteNonQuery()
                End Using
            End While
        Catch ex As MySqlException
            Mensaje(ex.Number, 16, ex.Message)
        End Try
        Terminar(&H10, filas, &HFD)
    End Sub

    ' ERROR token above class 10, INFO token otherwise.
    Public Sub Mensaje(numero As Integer, clase As Byte, texto As String)
        If Eco Then Console.WriteLine(texto)
        Fallo = Fallo OrElse clase > 10
        Token(CByte(If(clase > 10, &HAA, &HAB)), Sub()
                                                     W.Write(numero) : W.Write(CByte(1)) : W.Write(clase) : W.Write(CUShort(texto.Length)) : W.Write(Encoding.Unicode.GetBytes(texto))
                                                     ' Server and procedure names are sent empty and the
                                                     ' line number as 0, whereas SQL Server fills them
                                                     ' in.
                                                     BVarchar("") : BVarchar("") : W.Write(0)
                                                 End Sub)
    End Sub

    ' The request's last DONE: with the error status when a message above class 10 was sent, which is then forgotten.
    Public Sub Terminar(estado As Integer, cuenta As Long, token As Byte)
        Done(If(Fallo, 2, estado), 0, cuenta, token)
        Fallo = False
    End Sub

    Public Sub Done(estado As Integer, orden As Integer, cuenta As Long, Optional token As Byte = &HFD)
        W.Write(token) : W.Write(CUShort(estado)) : W.Write(CUShort(orden)) : W.Write(cuenta)
    End Sub

    Private Sub Entorno(tipo As Byte, valor As String)
        Token(&HE3, Sub()
                        W.Write(tipo) : BVarchar(valor) : BVarchar("")
                    End Sub)
    End Sub

    ' A token whose body is preceded by its length in two bytes.
    Private Sub Token(tipo As Byte, cuerpo As Action)
        W.Write(tipo) : W.Write(CUShort(0))
        Dim inicio = Salida.Position
        cuerpo()
        Dim fin = Salida.Position
        Salida.Position = inicio - 2 : W.Write(CUShort(fin - inicio)) : Salida.Position = fin
    End Sub

    Private Sub BVarchar(s As String)
        W.Write(CByte(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Conexion IsNot Nothing Then Conexion.Dispose()
    End Sub

End Class

' A procedure kept by the stand-in: its parameters from the CREATE PROCEDURE header, and its body.
Public Class Procedimiento
    Public ReadOnly Parametros As New List(Of Parametro)
    Public ReadOnly Cuerpo As String

    Public Sub New(cabecera As String, cuerpo As String)
        Dim m = Regex.Match(cuerpo, "^\s*BEGIN\b(.*)\bEND\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Me.Cuerpo = If(m.Success, m.Groups(1).Value, cuerpo)
        For Each p As Match In Regex.Matches(cabecera, "(@\w+)\s+(\w+)\s*(?:\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\))?\s*(OUT(?:PUT)?\b)?", RegexOptions.IgnoreCase)
            Parametros.Add(New Parametro(p))
        Next
    End Sub
End Class

Public Class Parametro
    Public ReadOnly Nombre As String
    Public ReadOnly Tipo As SqlDbType
    Public ReadOnly Largo, Precision, Escala As Integer
    Public ReadOnly Salida As Boolean
    Public ReadOnly Columna As Columna

    Public Sub New(m As Match)
        Nombre = m.Groups(1).Value
        Tipo = CType([Enum].Parse(GetType(SqlDbType), m.Groups(2).Value, True), SqlDbType)
        Salida = m.Groups(5).Success
        Dim t As Type = GetType(String)
        Select Case Tipo
            Case SqlDbType.Int : t = GetType(Integer)
            Case SqlDbType.BigInt : t = GetType(Long)
            Case SqlDbType.SmallInt, SqlDbType.TinyInt : t = GetType(Short)
            Case SqlDbType.Bit : t = GetType(Boolean)
            Case SqlDbType.Float, SqlDbType.Real : t = GetType(Double)
            Case SqlDbType.DateTime : t = GetType(Date)
            Case SqlDbType.VarBinary : t = GetType(Byte())
            Case SqlDbType.Decimal
                t = GetType(Decimal)
                Precision = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 18)
                Escala = If(m.Groups(4).Success, CInt(m.Groups(4).Value), 0)
        End Select
        If Tipo <> SqlDbType.Decimal AndAlso m.Groups(3).Success Then Largo = CInt(m.Groups(3).Value)
        Columna = Columna.De(Nombre, t, Escala)
    End Sub
End Class
