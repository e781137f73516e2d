''' <summary>
''' Base class for the data layer. Subclasses supply the provider-specific connection,
''' command and adapter factories. One instance holds a single shared connection and at most
''' one open transaction.
''' </summary>
Public MustInherit Class Datos
		Implements IDisposable

		''' <summary>
		''' Cadena de conexión de la base de datos
		''' </summary>
		Protected mCadenaConexion As String = ""
		''' <summary>
		''' Conexión
		''' </summary>
		Protected mConexion As IDbConnection
		''' <summary>
		''' Transacción 
		''' </summary>
		Protected mTransaccion As IDbTransaction
		''' <summary>
		''' Indica si se está dentro de una transacción o no
		''' </summary>
		Protected mEnTransaccion As Boolean
		''' <summary>
		''' Propiedad auxiliar donde capturar mensajes de la DB
		''' </summary>
		''' <remarks></remarks>
		Protected mSQLInfoMessage As String = ""

		''' <summary>
		''' Crea la conexión a la DB a partir de la cadena de conexión descarga de la configuración
		''' </summary>
		''' <param name="Cadena"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Protected MustOverride Function CrearConexion(Cadena As String) As IDbConnection

		''' <summary>
		''' Crea el comando con los campor necesarios para trabajar con Stored Procedures
		''' </summary>
		''' <param name="ProcedimientoAlmacenado"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Protected MustOverride Function Comando(ByVal ProcedimientoAlmacenado As String) As IDbCommand

		''' <summary>
		''' Crea el comando con los campos necesarios para trabajar con sentencias SQL ad-hoc
		''' </summary>
		''' <param name="Sentencia"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Protected MustOverride Function ComandoAdHoc(ByVal Sentencia As String) As IDbCommand


		''' <summary>
		'''Crear un Adatpador a partir de un procedimiento almacenado
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">nombre del procedimiento almacenado a ejecutar</param>
		''' <param name="Args">Argumentos a enviar al procedimiento almacenado</param>
		''' <returns>DataAdapter a partir del comando necesario para trabajar con el procedimiento almacenado</returns>
		Protected MustOverride Function CrearDataAdapter(ByVal ProcedimientoAlmacenado As String, ByVal ParamArray Args() As Object) As IDbDataAdapter

		''' <summary>
		'''Crear un Adaptador a partir de una sentencia SQL ad-hoc
		''' </summary>
		''' <param name="SentenciaSQL">Sentencia SQL a ejecutar</param>
		''' <returns>DataAdapter a partir del comando necesario para trabajar con el procedimiento almacenado</returns>
		''' <remarks></remarks>
		Protected MustOverride Function CrearDataAdapterAdHoc(ByVal SentenciaSQL As String) As IDbDataAdapter

		''' <summary>
		''' Inserta los datos de una tabla mediante la utilización de una inserción masiva (BulkInsert para sqlServer)
		''' </summary>
		''' <param name="Tabla">tabla a insertar</param>
		''' <remarks></remarks>
		Public MustOverride Sub InsercionPreparada(ByVal Tabla As DataTable)

		''' <summary>
		''' Cambiar la cadena de conexión a la base en tiempo de ejecución. Si no se establece ninguna se define a partir de la configuración
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Property CadenaConexion As String
				Get
						' Lazy load from the CadenaConexion key in AppSettings. In VB a
						' Nothing string compares equal to "", so if the key is missing
						' the lookup is repeated on every read.
						If mCadenaConexion = "" Then mCadenaConexion = System.Configuration.ConfigurationManager.AppSettings("CadenaConexion")
						Return mCadenaConexion
				End Get
				Set(value As String)
						mCadenaConexion = value
				End Set
		End Property

		Protected ReadOnly Property Conexion As IDbConnection
				Get
						Try
								' The connection is created once and reused by every
								' command of this instance.
								If mConexion Is Nothing Then mConexion = CrearConexion(CadenaConexion)
								' Puts the connection string back when the shared
								' connection reports it empty.
								If mConexion.ConnectionString = "" Then mConexion.ConnectionString = CadenaConexion
								Return mConexion
						Catch ex As Exception
								Throw
						End Try
				End Get
		End Property

		Public ReadOnly Property EnTransaccion As Boolean
				Get
						Return mEnTransaccion
				End Get
		End Property

		Public Property sqlInfoMessage As String
				Get
						Return mSQLInfoMessage
				End Get
				Set(value As String)
						mSQLInfoMessage = value
				End Set
		End Property

		''' <summary>
		''' Crear y rellena un dataset a partir de un nuevo procedimiento almacenado
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">nombre del procedimiento almacenado a ejecutar</param>
		''' <returns>Dataset con los datos obtenidos por el procedimiento almacenado</returns>
		''' <remarks></remarks>
		Public Function TraerDataset(ByVal ProcedimientoAlmacenado As String) As DataSet

				Try
						Dim ds As New DataSet
						' Fill opens and closes the connection itself when it is closed,
						' so no explicit Open is needed here. The call goes through the
						' ParamArray overload with an empty array, so no parameters are
						' loaded.
						CrearDataAdapter(ProcedimientoAlmacenado).Fill(ds)
						Return ds
				Catch ex As Exception
						Throw
				End Try

		End Function

		''' <summary>
		''' Crear y rellena un dataset para un procedimiento almacenado con argumentos
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">nombre del procedimiento almacenado a ejecutar</param>
		''' <param name="Argumentos"> a enviar al procedimiento almacenado</param>
		''' <returns>Dataset con los datos obtenidos por el procedimiento almacenado</returns>
		''' <remarks></remarks>
		Public Function TraerDataset(ByVal ProcedimientoAlmacenado As String, ByVal ParamArray Argumentos() As Object) As DataSet
				Dim dsDatos As New DataSet
				Try

						' Comando derives parameters from the server, so index 0 is the
						' return value and argument i goes to parameter i + 1.
						Dim Adaptador As IDbDataAdapter = CrearDataAdapter(ProcedimientoAlmacenado, Argumentos)
						Adaptador.Fill(dsDatos)
						'Recolecta los parámetros de salida buscando el procedimiento almacenado
						Dim param As Object
						' Output values reach the caller only when the caller passed an
						' array. Arguments listed one by one are packed into a new array
						' that the caller never sees.
						For intparam As Integer = 0 To Adaptador.SelectCommand.Parameters.Count - 1
								param = Adaptador.SelectCommand.Parameters(intparam)
								' Parameter intparam maps back to the argument that
								' CargarParametros put in it: Argumentos(intparam) on
								' MySqlCommand, else Argumentos(intparam - 1), because
								' parameter 0 is the return value and has ReturnValue
								' direction, so it never matches.
								Dim intArgumento As Integer = If(Adaptador.SelectCommand.GetType.Name = "MySqlCommand", intparam, intparam - 1)
								If (param.Direction = ParameterDirection.Output Or param.Direction = ParameterDirection.InputOutput) AndAlso Argumentos.Length > intArgumento Then
										Argumentos.SetValue(param.Value, intArgumento)
								End If
								param = Nothing
						Next
						Adaptador = Nothing
						Return dsDatos
				Catch ex As Exception
						' When the failure comes from assigning the connection to the
						' command, the call is retried once more with "||" appended.
						' Comando removes that suffix again, so the same procedure runs.
						If ex.StackTrace.StartsWith("   at System.Data.SqlClient.SqlCommand.set_Connection") Then
								Return TraerDataset(ProcedimientoAlmacenado & "||", Argumentos)
						End If
						Throw
				End Try

		End Function

		''' <summary>
		'''  Crear y rellena un datatable para un procedimiento almacenado
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">nombre del procedimiento almacenado a ejecutar</param>
		''' <returns>Datatable con los datos obtenidos por el procedimiento almacenado</returns>
		''' <remarks></remarks>
		Public Function TraerDataTable(ByVal ProcedimientoAlmacenado As String) As DataTable
				Try
						' Throws if the procedure returns no result set, because the
						' dataset then has no tables.
						Return TraerDataset(ProcedimientoAlmacenado).Tables(0)
				Catch ex As Exception
						Throw
				End Try
		End Function
		''' <summary>
		'''  Crear y rellenar un datatable para un nuevo  procedimiento almacenado descargando los campos de la DB
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">nombre del procedimiento almacenado a ejecutar</param>
		''' <param name="Argumentos"> a enviar al procedimiento almacenado</param>
		''' <returns>Datatable con los datos obtenidos por el procedimiento almacenado</returns>
		''' <remarks></remarks>
		Public Function TraerDataTable(ByVal ProcedimientoAlmacenado As String, ByVal ParamArray Argumentos() As Object) As DataTable
				Try
						Return TraerDataset(ProcedimientoAlmacenado, Argumentos).Tables(0)
				Catch ex As Exception
						Throw
				End Try
		End Function

		''' <summary>
		''' Rellena y devuelve un DataSet para una sentencia SQL ad-hoc
		''' </summary>
		''' <param name="sSentencia">Sentencia SQL</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function TraerDataSetAdHoc(ByVal sSentencia As String) As DataSet
				Try
						Dim ds As New DataSet
						CrearDataAdapterAdHoc(sSentencia).Fill(ds)
						Return ds
				Catch ex As Exception
						' Same retry as for stored procedures. ComandoAdHoc strips the
						' trailing "||" before building the command.
						If ex.StackTrace.StartsWith("   at System.Data.SqlClient.SqlCommand.set_Connection") Then
								Return TraerDataSetAdHoc(sSentencia & "||")
						End If
						Throw
				End Try

		End Function


		''' <summary>
		''' Rellena y devuelve un DataTable para una sentencia SQL ad-hoc
		''' </summary>
		''' <param name="sSentencia">Sentencia SQL ad-hoc</param>
		''' <returns>DataSet con la información resultante de la ejecución de la sentencia</returns>
		''' <remarks></remarks>
		Public Function TraerDataTableAdHoc(ByVal sSentencia As String) As DataTable
				Try
						Return TraerDataSetAdHoc(sSentencia).Tables(0)
				Catch ex As Exception
						Throw
				End Try
		End Function
		''' <summary>
		''' Obtiene el valor resultante de la ejecución de una sentenca SQL ad-hoc
		''' </summary>
		''' <param name="sSentencia">Sentencia </param>
		''' <returns>Objeto que representa el resultado de la ejecución</returns>
		''' <remarks></remarks>
		Public Function TraerValorAdHoc(ByVal sSentencia As String) As Object
				Dim ValorDevuelto As Object
				Try
						Dim cmd As IDbCommand = ComandoAdHoc(sSentencia)
						Try
								' Inside a transaction the shared connection is already
								' open and must stay open until the commit or rollback, so
								' Open and Close are skipped.
								If EnTransaccion = False Then Conexion.Open()
								ValorDevuelto = cmd.ExecuteScalar
								If EnTransaccion = False Then Conexion.Close()
						Catch ex As Exception
								Throw
						Finally
								' Closes the connection on failure as well, but only when
								' no transaction owns it.
								If EnTransaccion = False AndAlso Not Conexion.State = ConnectionState.Closed Then Conexion.Close()
						End Try
						cmd = Nothing
						Return ValorDevuelto
				Catch ex As Exception
						If ex.StackTrace.StartsWith("   at System.Data.SqlClient.SqlCommand.set_Connection") Then
								Return TraerValorAdHoc(sSentencia & "||")
						End If
						Throw
				End Try

		End Function

		''' <summary>
		''' Ejecuta el stored procedure y retorna el valor del primer parámetro de salida 
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">Nombre del stored procedure que se va a ejecutar</param>
		''' <returns>Primer parámetro de salida del stored procedure, Nothing si no existe parámetro de salida</returns>
		''' <remarks>Esta función no debe ser usada para los stored procedures que devuelven múltiples parámetos de salida</remarks>
		Public Function TraerValor(ByVal ProcedimientoAlmacenado As String) As Object
				Try
						Dim cmd As IDbCommand = Comando(ProcedimientoAlmacenado)
						Try
								If EnTransaccion = False Then Conexion.Open()
								' The scalar result is discarded. Only output parameters
								' are returned.
								Dim ValorDevuelto As Object = cmd.ExecuteScalar
								If EnTransaccion = False Then Conexion.Close()
						Catch ex As Exception
								Throw
						Finally
								If EnTransaccion = False AndAlso Not Conexion.State = ConnectionState.Closed Then Conexion.Close()
						End Try

						' Returns the first Output or InputOutput parameter in derived
						' order. The return value parameter has ReturnValue direction and
						' is skipped. Without output parameters the result is Nothing.
						For Each objPar As IDataParameter In cmd.Parameters
								If objPar.Direction = ParameterDirection.Output Or objPar.Direction = ParameterDirection.InputOutput Then Return objPar.Value
						Next objPar
						cmd = Nothing
						Return Nothing
				Catch ex As Exception
						If ex.StackTrace.StartsWith("   at System.Data.SqlClient.SqlCommand.set_Connection") Then
								Return TraerValor(ProcedimientoAlmacenado & "||")
						End If
						Throw
				End Try
		End Function


		''' <summary>
		''' Ejecuta el stored procedure y retorna el valor del primer parámetro de salida 
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">Nombre del stored procedure que se va a ejecutar</param>
		''' <param name="Argumentos">Lista de argumentos que se van a pasar al stored procedure</param>
		''' <returns>Primer parámetro de salida del stored procedure, Nothing si no existe parámetro de salida</returns>
		''' <remarks>Esta función no debe ser usada para los stored procedures que devuelven múltiples parámetos de salida</remarks>
		Public Function TraerValor(ByVal ProcedimientoAlmacenado As String, ByVal ParamArray Argumentos() As Object) As Object
				Try
						Dim cmd As IDbCommand = Comando(ProcedimientoAlmacenado)
						' Arguments fill the parameters in the order the procedure
						' declares them, not by name.
						CargarParametros(cmd, Argumentos)
						Try
								If EnTransaccion = False Then Conexion.Open()
								cmd.ExecuteNonQuery()
								If EnTransaccion = False Then Conexion.Close()
						Catch ex As Exception
								Throw
						Finally
								If EnTransaccion = False AndAlso Not Conexion.State = ConnectionState.Closed Then Conexion.Close()
						End Try

						For Each objPar As IDataParameter In cmd.Parameters
								If objPar.Direction = ParameterDirection.Output Or objPar.Direction = ParameterDirection.InputOutput Then Return objPar.Value
						Next objPar
						Return Nothing
				Catch ex As Exception
						If ex.StackTrace.StartsWith("   at System.Data.SqlClient.SqlCommand.set_Connection") Then
								Return TraerValor(ProcedimientoAlmacenado & "||", Argumentos)
						End If
						Throw
				End Try
		End Function


		''' <summary>
		''' Devuelve un DataRow para el nombre de tabla especificado
		''' </summary>
		''' <param name="NombreTabla">Nombre de la tabla de la cual se va a obtener el 'DataRow'</param>
		''' <returns>Un 'DataRow' con la estructura de la tabla</returns>
		''' <remarks></remarks>
		Public Function TraerNuevaFila(ByVal NombreTabla As String) As DataRow
				Try
						'Usando NewRow obtengo la estructura de la tabla
						Dim sSentenciaNewRow As String = "SELECT * FROM " & NombreTabla & " WHERE ID" & NombreTabla & "=0"
						Return TraerDataTableAdHoc(sSentenciaNewRow).NewRow

				Catch ex As Exception
						Throw
				End Try
		End Function


		''' <summary>
		''' Rellena con los valores del array de parámetros enviados los parámetros del comando.
		''' Primero busca una correspondencia directa.
		''' Si no se encuntra se busca un parámetro que empieze con @ cuyo nombre sea el resultado de quitar el @ a los parámetros recibidos.
		''' </summary>
		''' <param name="cmd">Comando a rellenar</param>
		''' <param name="Args">Lista de parámetros y valores</param>
		''' <remarks></remarks>
		Protected Sub CargarParametros(ByVal cmd As IDbCommand, ByVal Args() As Object)
				Try
						With cmd
								' An empty array gives an upper bound of -1, so nothing is
								' loaded. A Nothing array throws. More arguments than
								' parameters fails on the index.
								For i As Integer = 0 To Args.GetUpperBound(0)
										' The provider is detected by type name. On that
										' provider, argument i fills parameter i directly.
										If cmd.GetType.Name = "MySqlCommand" Then
												CType(.Parameters(i), IDataParameter).Value = Args(i)
										Else
												' Skips parameter 0, which holds the return value
												' added by DeriveParameters.
												CType(.Parameters(i + 1), IDataParameter).Value = Args(i)
										End If
								Next
						End With
				Catch ex As Exception
						Throw
				End Try
		End Sub


		''' <summary>
		'''  Ejecuta un procedimiento almacenado o una sentencia ad-hoc
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">nombre del procedimiento almacenado a ejecutar</param>
		''' <returns>El número de filas afectadas por el comando</returns>
		''' <remarks></remarks>
		Public Function Ejecutar(ByVal ProcedimientoAlmacenado As String) As Integer
				Dim nReturn As Integer
				Dim sError As String = ""
				Try
						Dim cmd As IDbCommand = Comando(ProcedimientoAlmacenado)
						Try
								If EnTransaccion = False Then Conexion.Open()
								nReturn = cmd.ExecuteNonQuery
								If EnTransaccion = False Then Conexion.Close()
						Catch exsql As Data.SqlClient.SqlException
								' Every server error goes on its own line, each preceded
								' by a newline. Two errors E1 and E2 give a newline, E1, a
								' newline, E2.
								For i As Integer = 0 To exsql.Errors.Count - 1
										sError = sError & System.Environment.NewLine & exsql.Errors(i).Message.ToString
								Next
						Catch ex As Exception
								sError = ex.Message
						Finally
								If EnTransaccion = False AndAlso Not Conexion.State = ConnectionState.Closed Then Conexion.Close()
						End Try

						cmd = Nothing
						' Errors of severity 16 or lower come through InfoMessage rather
						' than as an exception, because FireInfoMessageEventOnUserErrors
						' is set. A pending message replaces any exception text and is
						' cleared once it has been used.
						If Not String.IsNullOrEmpty(mSQLInfoMessage) Then
								sError = mSQLInfoMessage
								mSQLInfoMessage = Nothing
						End If

						' The error is raised only after the connection has been closed.
						If Not String.IsNullOrEmpty(sError) Then Throw New Exception(sError)
						Return nReturn
				Catch ex As Exception
						Throw
				End Try
		End Function

		''' <summary>
		''' Ejecuta una sentencia SQL ad-hoc
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">Sentencia SQL ad-hoc a ejecutar</param>
		''' <returns>El número de filas afectadas por el comando</returns>
		''' <remarks></remarks>
		Public Function EjecutarAdHoc(ByVal ProcedimientoAlmacenado As String) As Integer
				Dim nReturn As Integer
				Dim sError As String = ""
				Try
						Dim cmd As IDbCommand = ComandoAdHoc(ProcedimientoAlmacenado)
						Try
								If EnTransaccion = False Then Conexion.Open()
								nReturn = cmd.ExecuteNonQuery
								If EnTransaccion = False Then Conexion.Close()
						Catch exsql As Data.SqlClient.SqlException
								For i As Integer = 0 To exsql.Errors.Count - 1
										sError = sError & System.Environment.NewLine & exsql.Errors(i).Message.ToString
								Next
						Catch ex As Exception
								sError = ex.Message
						Finally
								If EnTransaccion = False AndAlso Not Conexion.State = ConnectionState.Closed Then Conexion.Close()
						End Try

						cmd = Nothing
						If Not String.IsNullOrEmpty(mSQLInfoMessage) Then
								sError = mSQLInfoMessage
								mSQLInfoMessage = Nothing
						End If

						If Not String.IsNullOrEmpty(sError) Then Throw New Exception(sError)
						Return nReturn
				Catch ex As Exception
						Throw
				End Try
		End Function

		''' <summary>
		''' Lanza el comando asociado a un stored procedure
		''' </summary>
		''' <param name="ProcedimientoAlmacenado">nombre del procedimiento almacenado a ejecutar</param>
		''' <param name="Argumentos">parámetros y valores a utilizar en la ejecución\"></param>
		''' <returns>Número de filas afectadas por la ejecución</returns>
		''' <remarks></remarks>
		Public Function Ejecutar(ByVal ProcedimientoAlmacenado As String, ByVal ParamArray Argumentos() As Object) As Integer
				Dim nReturn As Integer
				Dim sError As String = ""

				Try
						Dim cmd As IDbCommand = Comando(ProcedimientoAlmacenado)
						CargarParametros(cmd, Argumentos)

						Try
								If EnTransaccion = False Then Conexion.Open()
								nReturn = cmd.ExecuteNonQuery
								If EnTransaccion = False Then Conexion.Close()
						Catch exsql As Data.SqlClient.SqlException
								For intError As Integer = 0 To exsql.Errors.Count - 1
										sError = sError & System.Environment.NewLine & exsql.Errors(intError).Message.ToString
								Next
						Catch ex As Exception
								sError = ex.Message
						Finally
								If EnTransaccion = False AndAlso Not Conexion.State = ConnectionState.Closed Then Conexion.Close()
						End Try

						'Añadimos el sqlInfoMessage por error al lanzar error 
						If Not String.IsNullOrEmpty(mSQLInfoMessage) Then
								sError = mSQLInfoMessage
								mSQLInfoMessage = Nothing
						End If

						' On error this throws before the output values are copied, so
						' Argumentos is left as it was.
						If Not String.IsNullOrEmpty(sError) Then Throw New Exception(sError)
						' Interpreta el valor devuelto por el stored procedure, y si existen los almacena en el array enviado
						Dim objPar As Object
						For i As Integer = 0 To cmd.Parameters.Count - 1
								objPar = cmd.Parameters(i)
								' Parameter i is written back to the argument that
								' CargarParametros put in it, when the caller passed one:
								' Argumentos(i) on MySqlCommand, else Argumentos(i - 1)
								' because parameter 0 is the return value.
								Dim intArgumento As Integer = If(cmd.GetType.Name = "MySqlCommand", i, i - 1)
								If (objPar.Direction = ParameterDirection.Output Or objPar.Direction = ParameterDirection.InputOutput) AndAlso Argumentos.Length > intArgumento Then Argumentos.SetValue(objPar.Value, intArgumento)
								objPar = Nothing
						Next
						Return nReturn
				Catch ex As Exception
						Throw
				End Try
		End Function

		''' <summary>
		''' Inicia una transacción
		''' </summary>
		''' <remarks></remarks>
		Public Sub IniciarTransaccion(Optional ByVal Aislacion As IsolationLevel = IsolationLevel.ReadUncommitted)
				Try
						' Opens the shared connection and keeps it open. From here on,
						' each command picks up mTransaccion when it is built.
						Conexion.Open()
						' The default isolation is ReadUncommitted, so reads can see
						' uncommitted changes made by other sessions.
						mTransaccion = Conexion.BeginTransaction(Aislacion)
						' Set only after BeginTransaction succeeds. If it fails, the
						' connection is closed again, so the methods above still open
						' and close it themselves.
						mEnTransaccion = True
				Catch ex As Exception
						If EnTransaccion = False AndAlso Not Conexion.State = ConnectionState.Closed Then Conexion.Close()
						Throw
				End Try

		End Sub

		''' <summary>
		''' Finaliza y cierra una transacción
		''' </summary>
		''' <remarks></remarks>
		Public Sub TerminarTransaccion()
				Try
						' Throws if no transaction was started. If the commit fails,
						' EnTransaccion stays True and the connection stays open.
						mTransaccion.Commit()
						mTransaccion = Nothing
						mEnTransaccion = False
						Conexion.Close()

				Catch ex As Exception
						Throw
				End Try
		End Sub

		''' <summary>
		''' Aborta y cierra una transacción
		''' </summary>
		''' <remarks></remarks>
		Public Sub AbortarTransaccion()
				Try
						' If the rollback fails, the transaction state is not reset and
						' the connection is not closed.
						mTransaccion.Rollback()
						mTransaccion = Nothing
						mEnTransaccion = False
						Conexion.Close()
				Catch ex As Exception
						Throw
				End Try

		End Sub

		''' <summary>
		''' Libera los recursos utilizados por la conexión
		''' </summary>
		''' <remarks></remarks>
		Public Sub Dispose() Implements System.IDisposable.Dispose
				Try
						' A connection that was never used was never created, so there is
						' nothing to release.
						If Not mConexion Is Nothing Then
								If Not mConexion.State = ConnectionState.Closed Then mConexion.Close()
								mConexion.Dispose()
						End If
				Catch ex As Exception
						Throw
				End Try
		End Sub

End Class
