''' <summary>
''' SQL Server implementation. Every procedure command derives its parameters from the
''' server, and server messages are gathered into sqlInfoMessage.
''' </summary>
Public Class DatosSQLServer
		Inherits Datos

		''' <summary>
		''' Sobreescribe la clase para crear los parámetros de los comandos SQL Server
		''' </summary>
		''' <param name="ProcedimientoAlmacenado"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Protected Overrides Function Comando(ProcedimientoAlmacenado As String) As IDbCommand
				Try
						' Removes the "||" retry marker added by the callers in Datos. For
						' example, "spAlta||" becomes "spAlta".
						If Right(ProcedimientoAlmacenado, 2) = "||" Then ProcedimientoAlmacenado = ProcedimientoAlmacenado.Substring(0, Len(ProcedimientoAlmacenado) - 2)
						Dim Conex As New Data.SqlClient.SqlConnection
						Dim Comm As Data.SqlClient.SqlCommand
						Try
								' DeriveParameters needs an open connection, so a separate
								' short-lived connection is used here and the shared one
								' is left untouched.
								Conex = New Data.SqlClient.SqlConnection(CadenaConexion)
								AddHandler Conex.InfoMessage, New Data.SqlClient.SqlInfoMessageEventHandler(AddressOf Connection_InfoMessage)
								' Sends errors of severity 16 or lower to InfoMessage
								' instead of throwing them.
								Conex.FireInfoMessageEventOnUserErrors = True
								'Indica que debe hacer throw las excepciones generadas por otras 
								'conexiones SQL ya ejecutadas(comentadas como PRINT 'mensaje')
								Conex.Open()

								Comm = New Data.SqlClient.SqlCommand(ProcedimientoAlmacenado, Conex)
								'Indica que el comando es un stored procedure y no una sentencia SQL 
								Comm.CommandType = CommandType.StoredProcedure
								'Timeout de ejecución de 30 minutos
								Comm.CommandTimeout = 1800
								' Fills Parameters from the procedure definition, return
								' value first.
								Data.SqlClient.SqlCommandBuilder.DeriveParameters(Comm)
								Conex.Close()
						Catch ex As Exception
								Throw
						Finally
								If Not Conex Is Nothing AndAlso Not Conex.State = ConnectionState.Closed Then Conex.Close()
						End Try

						' The command runs on the shared connection, so it sees the open
						' transaction and the caller's Open and Close.
						Comm.Connection = CType(Conexion, Data.SqlClient.SqlConnection)
						' Nothing when there is no transaction.
						Comm.Transaction = CType(mTransaccion, Data.SqlClient.SqlTransaction)
						Return Comm
				Catch ex As Data.SqlClient.SqlException
						Throw
				End Try
		End Function

		''' <summary>
		''' Crea los comandos para trabajar con SQL Ad-Hoc
		''' </summary>
		''' <param name="sSentencia"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Protected Overrides Function ComandoAdHoc(ByVal sSentencia As String) As IDbCommand
				Try
						' Removes the "||" retry marker, so the statement text runs
						' unchanged.
						If Right(sSentencia, 2) = "||" Then sSentencia = sSentencia.Substring(0, Len(sSentencia) - 2)
						Dim Conex As New Data.SqlClient.SqlConnection
						Dim Comm As Data.SqlClient.SqlCommand
						Try
								Conex = New Data.SqlClient.SqlConnection(CadenaConexion)
								AddHandler Conex.InfoMessage, New Data.SqlClient.SqlInfoMessageEventHandler(AddressOf Connection_InfoMessage)
								Conex.FireInfoMessageEventOnUserErrors = True
								'Indica que debe hacer throw las excepciones generadas por otras 
								'conexiones SQL ya ejecutadas(comentadas como PRINT 'mensaje')
								Conex.Open()

								Comm = New Data.SqlClient.SqlCommand(sSentencia, Conex)
								'Timeout de ejecución de 30 minutos
								Comm.CommandTimeout = 1800
								Comm.CommandType = CommandType.Text
								Conex.Close()
						Catch ex As Exception
								Throw
						Finally
								If Not Conex Is Nothing AndAlso Not Conex.State = ConnectionState.Closed Then Conex.Close()
						End Try

						Comm.Connection = CType(Conexion, Data.SqlClient.SqlConnection)
						Comm.Transaction = CType(mTransaccion, Data.SqlClient.SqlTransaction)
						Return Comm
				Catch ex As Data.SqlClient.SqlException
						Throw
				End Try
		End Function

		''' <summary>
		''' Crea una conexión con el objeto SqlClient.SqlConnection" asociada al evento mensaje SQL
		''' </summary>
		''' <param name="Cadena"></param>
		''' <returns>Instancia del objeto</returns>
		''' <remarks></remarks>
		Protected Overrides Function CrearConexion(ByVal Cadena As String) As IDbConnection
				Dim Conex As New Data.SqlClient.SqlConnection(Cadena)
				' The same handler is on the shared connection, so messages raised during
				' execution land in sqlInfoMessage.
				AddHandler Conex.InfoMessage, New Data.SqlClient.SqlInfoMessageEventHandler(AddressOf Connection_InfoMessage)
				Conex.FireInfoMessageEventOnUserErrors = True
				Return Conex
		End Function

		Protected Overrides Function CrearDataAdapter(ByVal ProcedimientoAlmacenado As String, ByVal ParamArray Args() As Object) As IDbDataAdapter
				Dim cmd As Data.SqlClient.SqlCommand = CType(Comando(ProcedimientoAlmacenado), Data.SqlClient.SqlCommand)
				'Timeout de ejecución de 30 minutos
				cmd.CommandTimeout = 1800

				' When Args is Nothing the derived parameters keep their default values.
				If Not Args Is Nothing Then CargarParametros(cmd, Args)
				Return New Data.SqlClient.SqlDataAdapter(cmd)
		End Function

		Protected Overrides Function CrearDataAdapterAdHoc(ByVal sSentencia As String) As IDbDataAdapter
				Dim cmd As Data.SqlClient.SqlCommand = CType(ComandoAdHoc(sSentencia), Data.SqlClient.SqlCommand)
				'Timeout de ejecución de 30 minutos
				cmd.CommandTimeout = 1800
				Return New Data.SqlClient.SqlDataAdapter(cmd)
		End Function

		Public Overrides Sub InsercionPreparada(ByVal Tabla As DataTable)
				Try
						If EnTransaccion = False Then Conexion.Open()
						' On the shared connection, inside the open transaction when there is one.
						Using Copia As New Data.SqlClient.SqlBulkCopy(CType(Conexion, Data.SqlClient.SqlConnection), Data.SqlClient.SqlBulkCopyOptions.Default, CType(mTransaccion, Data.SqlClient.SqlTransaction))
								Copia.DestinationTableName = Tabla.TableName
								Copia.WriteToServer(Tabla)
						End Using
						If EnTransaccion = False Then Conexion.Close()
				Catch ex As Exception
						Throw
				Finally
						If EnTransaccion = False AndAlso Not Conexion.State = ConnectionState.Closed Then Conexion.Close()
				End Try
		End Sub

		Private Sub Connection_InfoMessage(sender As Object, e As System.Data.SqlClient.SqlInfoMessageEventArgs)

				' Any line that contains one of these terms, ignoring case, is dropped and
				' never reported as an error.
				Dim Excepciones As IList(Of String) = {"TRAZA", "CONFIGURACIÓN DE IDIOMA", "ADVERTENCIA:", "LA TRANSACCIÓN TERMINÓ EN EL DESENCADENADOR"}

				For Each dreSQL As Data.SqlClient.SqlError In e.Errors
						Dim Lineas As String()
						Lineas = Nothing
						' A message is split on CRLF, or on CR alone, so each line can be
						' filtered separately. A message without line breaks is checked as
						' a whole.
						If dreSQL.Message.Contains(Chr(13) & Chr(10)) Then
								Lineas = dreSQL.Message.Split(New String() {Chr(13) & Chr(10)}, StringSplitOptions.None)
						ElseIf dreSQL.Message.Contains(Chr(13)) Then
								Lineas = dreSQL.Message.Split(New String() {Chr(13)}, StringSplitOptions.None)
						End If

						If Not Lineas Is Nothing AndAlso Lineas.Count > 0 Then
								For Each sLinea As String In Lineas
										' Each kept line after the first is preceded by a
										' newline. For "A", "TRAZA x", "B", starting from an
										' empty message, the result is A, a newline, then B.
										sqlInfoMessage += IIf(Excepciones.Any(Function(termino As String) sLinea.IndexOf(termino, StringComparison.OrdinalIgnoreCase) >= 0), "", IIf(String.IsNullOrEmpty(mSQLInfoMessage), sLinea, String.Format("{0}{1}", System.Environment.NewLine, sLinea)))
								Next
						Else
								sqlInfoMessage += IIf(Excepciones.Any(Function(termino As String) dreSQL.Message.IndexOf(termino, StringComparison.OrdinalIgnoreCase) >= 0), "", IIf(String.IsNullOrEmpty(mSQLInfoMessage), dreSQL.Message, String.Format("{0}{1}", System.Environment.NewLine, dreSQL.Message)))
						End If
				Next

		End Sub
End Class
