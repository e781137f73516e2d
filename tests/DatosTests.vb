' Runs against the SQL Server stand-in started by scripts/test.sh with datos.sql.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own DatosSQLServer. Tests that
''' add rows delete them again, because other tests assert exact counts such as two clients. The
''' assembly attribute runs the tests one at a time, since they all share one database.
''' </summary>
Public Class DatosTests
    Private ReadOnly Datos As New DatosSQLServer

    <Fact>
    Public Sub ProcedimientoADataSetYDataTable()
        ' Tables(0) is the first result set the procedure returns. Its two rows are read by
        ' position, so the order in which the procedure returns them matters.
        Dim tabla = Datos.TraerDataset("spClientes").Tables(0)
        Assert.Equal(2, tabla.Rows.Count)
        Assert.Equal(New Date(2026, 1, 2, 3, 4, 5), tabla.Rows(0)("Alta"))
        ' CDec turns the value into a Decimal, so the comparison with 10.5D holds whatever numeric
        ' type the column comes back as.
        Assert.Equal(10.5D, CDec(tabla.Rows(0)("Saldo")))
        Assert.True(IsDBNull(tabla.Rows(1)("Alta")))
        ' The array is kept in a variable because the call writes output parameter values back
        ' into it. The 2 fills the input parameter and the Nothing slot receives the name.
        Dim argumentos As Object() = {2, Nothing}
        Assert.Equal("Luis", Datos.TraerDataTable("spCliente", argumentos).Rows(0)("Nombre"))
        Assert.Equal("Luis", argumentos(1))
    End Sub

    <Fact>
    Public Sub ConsultasAdHoc()
        Assert.Equal(2, Datos.TraerDataSetAdHoc("SELECT * FROM Clientes").Tables(0).Rows.Count)
        Assert.Equal("Ana", Datos.TraerDataTableAdHoc("SELECT Nombre FROM Clientes WHERE IDClientes = 1").Rows(0)(0))
        ' The expected value is a Long, so the count must come back boxed as a Long; a boxed
        ' Integer 2 would not compare equal.
        Assert.Equal(2L, Datos.TraerValorAdHoc("SELECT COUNT(*) FROM Clientes"))
    End Sub

    <Fact>
    Public Sub PrimerParametroDeSalida()
        ' TraerValor returns the value of the first output parameter. With spCliente, the 1 and
        ' Nothing fill the id and the output slot, so the result is that client's name.
        Assert.Equal(2, Datos.TraerValor("spTotal"))
        Assert.Equal("Ana", Datos.TraerValor("spCliente", 1, Nothing))
    End Sub

    <Fact>
    Public Sub NuevaFilaConLasColumnasDeLaTabla()
        Dim fila = Datos.TraerNuevaFila("Clientes")
        ' The names are compared in sequence, so the new row's columns must also keep the table's
        ' column order.
        Assert.Equal({"IDClientes", "Nombre", "Alta", "Saldo"}, fila.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Sub

    <Fact>
    Public Sub EjecutarDevuelveLasFilasAfectadas()
        ' The ad hoc UPDATE counts both rows as affected even though no value changes.
        Assert.Equal(1, Datos.Ejecutar("spRenombrar", 2, "Luis"))
        Assert.Equal(2, Datos.EjecutarAdHoc("UPDATE Clientes SET Nombre = Nombre"))
        Dim argumentos As Object() = {1, Nothing}
        ' Ejecutar fills output arguments the same way TraerDataTable does.
        Datos.Ejecutar("spCliente", argumentos)
        Assert.Equal("Ana", argumentos(1))
        ' An output parameter with no argument to take its value is left out.
        Datos.Ejecutar("spCliente", 1)
    End Sub

    <Fact>
    Public Sub LosMensajesDelServidorSonElErrorSinLasTrazas()
        ' Assert.Throws needs the exact type, so server errors must surface as a plain Exception,
        ' not a subclass. Its message is the server's lines joined with NewLine.
        Dim ex = Assert.Throws(Of Exception)(Function() Datos.Ejecutar("spAvisar"))
        Assert.Equal("Linea uno" & Environment.NewLine & "Fallo del proceso", ex.Message)
    End Sub

    <Fact>
    Public Sub TransaccionAbortadaYConfirmada()
        ' AbortarTransaccion discards the insert, so the count stays 2. TerminarTransaccion
        ' commits, so it becomes 3, and the final DELETE brings it back to 2 for the other tests.
        Datos.IniciarTransaccion()
        Datos.EjecutarAdHoc("INSERT INTO Clientes (IDClientes, Nombre) VALUES (3, 'Eva')")
        Datos.AbortarTransaccion()
        Assert.Equal(2L, Datos.TraerValorAdHoc("SELECT COUNT(*) FROM Clientes"))
        Datos.IniciarTransaccion()
        Datos.EjecutarAdHoc("INSERT INTO Clientes (IDClientes, Nombre) VALUES (3, 'Eva')")
        Datos.TerminarTransaccion()
        Assert.Equal(3L, Datos.TraerValorAdHoc("SELECT COUNT(*) FROM Clientes"))
        Datos.EjecutarAdHoc("DELETE FROM Clientes WHERE IDClientes = 3")
    End Sub

    <Fact>
    Public Sub SinCadenaSeTomaLaDeLaConfiguracion()
        ' An empty connection string makes the class fall back to the one in the configuration.
        Datos.CadenaConexion = ""
        Assert.Equal("Ana", Datos.TraerValorAdHoc("SELECT Nombre FROM Clientes WHERE IDClientes = 1"))
    End Sub

    <Fact>
    Public Sub ProcedimientoOTablaDesconocidos()
        ' An unknown procedure raises InvalidOperationException, while failing ad hoc SQL is a
        ' plain Exception. ToLower lets the table name match in any case.
        Assert.Throws(Of InvalidOperationException)(Function() Datos.TraerDataTable("spNoExiste"))
        Dim ex = Assert.Throws(Of Exception)(Function() Datos.EjecutarAdHoc("DELETE FROM NoExiste"))
        Assert.Contains("noexiste", ex.Message.ToLower())
    End Sub

    ''' <summary>
    ''' The DataTable's name, Masiva, is the table the rows go into. Row 2 carries DBNull so that a
    ''' null date is checked on the way through.
    ''' </summary>
    Private Shared Function TablaMasiva() As DataTable
        Dim tabla As New DataTable("Masiva")
        tabla.Columns.Add("ID", GetType(Integer))
        tabla.Columns.Add("Nombre", GetType(String))
        tabla.Columns.Add("Fecha", GetType(Date))
        tabla.Rows.Add(1, "uno", New Date(2026, 3, 4, 5, 6, 7))
        tabla.Rows.Add(2, "dos", DBNull.Value)
        tabla.Rows.Add(3, "tres", New Date(2026, 12, 31))
        Return tabla
    End Function

    <Fact>
    Public Sub InsercionMasivaDeUnaTabla()
        ' The rows are deleted before the asserts run, so a failing assert cannot leave rows
        ' behind for InsercionMasivaEnUnaTransaccionAbortada.
        Datos.InsercionPreparada(TablaMasiva())
        Dim leida = Datos.TraerDataTableAdHoc("SELECT ID, Nombre, Fecha FROM Masiva ORDER BY ID")
        Datos.EjecutarAdHoc("DELETE FROM Masiva")
        Assert.Equal(3, leida.Rows.Count)
        ' ItemArray is compared element by element, so the values must come back as Integer,
        ' String and Date.
        Assert.Equal({1, "uno", New Date(2026, 3, 4, 5, 6, 7)}, leida.Rows(0).ItemArray)
        Assert.True(IsDBNull(leida.Rows(1)("Fecha")))
        Assert.Equal("tres", leida.Rows(2)("Nombre"))
    End Sub

    <Fact>
    Public Sub InsercionMasivaEnUnaTransaccionAbortada()
        Datos.IniciarTransaccion()
        Datos.InsercionPreparada(TablaMasiva())
        Datos.AbortarTransaccion()
        ' A count of 0 shows that the bulk insert joined the open transaction and was rolled back
        ' with it.
        Assert.Equal(0L, Datos.TraerValorAdHoc("SELECT COUNT(*) FROM Masiva"))
    End Sub

End Class
