Imports MySql.Data.MySqlClient
Imports System.Data.Common
Imports C1.Win.C1Command

Partial Public Class clFuncionesGenericas


#Region "Variables"

#End Region

#Region "Metodos"

#Region "EjecutaSql"

    ''' <summary>
    ''' Runs one command inside its own transaction and commits it. The Boolean result comes from
    ''' the row count returned by ExecuteNonQuery: 3 affected rows give True and 0 rows give False.
    ''' Any error not shown to the user is rethrown as a new Exception whose message carries the
    ''' command text. That new exception does not keep the original as InnerException.
    ''' </summary>
    Public Shared Function EjecutaSqlConTransaccionMySQL(ByVal Conexion As MySqlConnection, ByVal Comando As MySqlCommand, Optional ByVal Mostrar_Error As Boolean = False, Optional ByVal MiliSegundosReintentos As Integer = 2500) As Boolean
        Dim Resultado As Boolean
        Dim AbreConexionLocal As Boolean = False
        Dim ComenzoTransaccion As Boolean = False
        Dim sw As New Stopwatch


        Try
            While True
                Try
                    ' Calling Start on a Stopwatch that is already running does nothing. The
                    ' elapsed time therefore counts from the first attempt, across every pass of
                    ' the loop.
                    sw.Start()
                    Resultado = True
                    ' Every double quote in the text becomes a single quote, including any that
                    ' sits inside a literal value. Callers can write string literals with double
                    ' quotes, but a value that really contains one is changed.
                    Comando.CommandText = Comando.CommandText.Replace("""", "'")
                    Comando.Connection = Conexion
                    ' The flag records whether this call opened the connection. The Finally block
                    ' then closes only a connection opened here, and a connection the caller
                    ' already had open stays open.
                    If Conexion.State = ConnectionState.Closed Then
                        AbreConexionLocal = True
                        TSOpenMySQL(Conexion)
                    Else
                        AbreConexionLocal = False
                    End If
                    ' The transaction must begin after the connection is open and before the
                    ' command runs, so that a failure can be rolled back in the catch blocks.
                    Comando.Transaction = Conexion.BeginTransaction()
                    ComenzoTransaccion = True
                    Resultado = Comando.ExecuteNonQuery()
                    ' The commit is reached only if ExecuteNonQuery did not throw. Any failure
                    ' jumps to a catch block, which rolls back only when ComenzoTransaccion shows
                    ' a transaction was started.
                    Comando.Transaction.Commit()

                    ' Operación con bloqueos exitosa, salimos del bucle
                    Exit While

                Catch ex As OleDb.OleDbException
                    If ComenzoTransaccion Then
                        Try
                            Comando.Transaction.Rollback()
                        Catch ex_Transaccion As Exception

                        End Try
                    End If

                    ' Lock-type errors are rechecked against the time budget. Once the elapsed
                    ' time passes MiliSegundosReintentos, the exception message starts with
                    ' "TS:TiempoSobrepasado" and includes the native error code, so callers can
                    ' recognise a timeout by its text.
                    If EsErrorTipoBloqueo(ex.Errors(0).NativeError) Then
                        If sw.ElapsedMilliseconds > MiliSegundosReintentos Then
                            ' Se acaba el bucle si el tiempo sobrepasa el tiempo de reintentos recibido
                            Throw New Exception("TS:TiempoSobrepasado|NativeError:" & ex.Errors(0).NativeError.ToString & "|" & ex.Message, ex)
                        End If

                        ' Si es un bloqueo dejamos que siga el bucle para reintentar la operación
                    Else
                        If Mostrar_Error And Not EsServicio Then
                            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                        Else
                            Throw New Exception(ex.Message & vbCrLf & Comando.CommandText)
                        End If
                    End If

                    ' Lets the window process pending messages between attempts, so the interface
                    ' keeps responding while the command waits on a lock.
                    System.Windows.Forms.Application.DoEvents()

                Catch Ex As Exception
                    If ComenzoTransaccion Then
                        Try
                            Comando.Transaction.Rollback()
                        Catch ex_Transaccion As Exception

                        End Try
                    End If

                    ' For non-OleDb errors the method either shows the message and leaves the
                    ' loop, returning False, or rethrows. The message box only appears when
                    ' Mostrar_Error is set and the process is not running as a service.
                    Resultado = False
                    If Mostrar_Error And Not EsServicio Then
                        MsgBox(Ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                        Exit While
                    Else
                        Throw New Exception(Ex.Message & vbCrLf & Comando.CommandText)
                    End If

                End Try
            End While
        Finally
            ' Cleanup failures are swallowed so they cannot hide the exception already propagating
            ' from the loop.
            Try
                sw.Stop()
            Catch ex As Exception

            End Try

            Try
                If AbreConexionLocal Then
                    Conexion.Close()
                End If
            Catch ex As Exception

            End Try
        End Try

        Return Resultado

    End Function

#End Region

#Region "Inicializador de menus y ventanas"

    ''' <summary>
    ''' Applies the stored permission rules to every command in the menu holder, matching each
    ''' command by its Name. PermisosObjeto catches its own errors outside service mode, so one
    ''' failing command does not stop the loop.
    ''' </summary>
    Public Shared Sub InicializaMenus(ByVal Menu As C1CommandHolder, ByVal Conexion As OleDb.OleDbConnection, ByVal Usuario As String, ByVal grupo As String)

        Dim Comando As C1.Win.C1Command.C1Command

        Try

            For Each Comando In Menu.Commands
                PermisosObjeto(Comando.Name, "Menu", Conexion, Usuario, grupo, Comando)
            Next Comando

        Catch ex As Exception
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "InicializaMenus")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' MySQL counterpart of the method above, with the same flow but through PermisosObjetoMySQL.
    ''' </summary>
    Public Shared Sub InicializaMenus(ByVal Menu As C1CommandHolder, ByVal Conexion As MySqlConnection, ByVal Usuario As String, ByVal grupo As String)

        Dim Comando As C1.Win.C1Command.C1Command

        Try

            For Each Comando In Menu.Commands
                PermisosObjetoMySQL(Comando.Name, "Menu", Conexion, Usuario, grupo, Comando)
            Next Comando

        Catch ex As Exception
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "InicializaMenus")
            End If
        End Try

    End Sub

#Region "Permisos y Visualizaciones"

    ''' <summary>
    ''' Checks two rule tables in turn: the user rule in ExcUsu and then the group rule in ExcGru,
    ''' both keyed by Nombre. Each row found is applied. Restrictions only ever disable or hide,
    ''' never re-enable, so a user rule and a group rule add up rather than override each other.
    ''' </summary>
    Public Shared Sub PermisosObjeto(ByVal Nombre As String, ByVal Tipo As String, ByVal conexion As OleDb.OleDbConnection,
                                     ByVal Usuario As String, ByVal grupo As String, Optional ByVal Objeto As Object = Nothing)
        Dim Registro As DataRow
        Try
            ' The values go through named parameters in a dictionary instead of being concatenated
            ' into the filter text.
            Registro = Lee_Registro(conexion, "ExcUsu", "Codigo_Usuario=@pUsuario AND Nombre=@pNombre", "", 0, False, True, Nothing, New Dictionary(Of String, Object) From {{"@pUsuario", Usuario}, {"@pNombre", Nombre}})
            If Not IsNothing(Registro) Then
                LimitarAccesoObjeto(Registro, Tipo, Objeto)
            End If

            Registro = Lee_Registro(conexion, "ExcGru", "Codigo_Grupo=@pGrupo AND Nombre=@pNombre", "", 0, False, True, Nothing, New Dictionary(Of String, Object) From {{"@pGrupo", grupo}, {"@pNombre", Nombre}})
            If Not IsNothing(Registro) Then
                LimitarAccesoObjeto(Registro, Tipo, Objeto)
            End If

        Catch ex As Exception
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "PermisosObjeto")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' MySQL counterpart of PermisosObjeto, reading the same two tables through LeeRegistroMySQL.
    ''' </summary>
    Public Shared Sub PermisosObjetoMySQL(ByVal Nombre As String, ByVal Tipo As String, ByVal conexion As MySqlConnection,
                                          ByVal Usuario As String, ByVal grupo As String, Optional ByVal Objeto As Object = Nothing)
        Dim Registro As DataRow
        Try
            Registro = LeeRegistroMySQL(conexion, "ExcUsu", "Codigo_Usuario=@pUsuario AND Nombre=@pNombre", "", 0, False, True, Nothing, New Dictionary(Of String, Object) From {{"@pUsuario", Usuario}, {"@pNombre", Nombre}})

            If Not IsNothing(Registro) Then
                LimitarAccesoObjeto(Registro, Tipo, Objeto)
            End If

            Registro = LeeRegistroMySQL(conexion, "ExcGru", "Codigo_Grupo=@pGrupo AND Nombre=@pNombre", "", 0, False, True, Nothing, New Dictionary(Of String, Object) From {{"@pGrupo", grupo}, {"@pNombre", Nombre}})
            If Not IsNothing(Registro) Then
                LimitarAccesoObjeto(Registro, Tipo, Objeto)
            End If
        Catch ex As Exception
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "PermisosObjeto")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when Tipo is "MENU", compared case-insensitively; any other type does nothing.
    ''' Objeto is late-bound, so the enabled and visible members are looked up at run time. A
    ''' Nothing Objeto, or a DBNull in either flag column, throws, and the error is handled by the
    ''' catch below.
    ''' </summary>
    Private Shared Sub LimitarAccesoObjeto(ByVal Registro As DataRow, ByVal Tipo As String, Optional ByVal Objeto As Object = Nothing)

        Try
            Select Case Tipo.ToUpper
                Case "MENU"
                    'NOTA: Los objetos que pueden recibir solo modificaciones son campos, combos y menus.
                    If Registro("Denegar_Modificaciones") Then
                        Objeto.enabled = False
                    End If
                    If Registro("Denegar_Visualizacion") Then
                        Objeto.visible = False
                    End If
            End Select
        Catch ex As Exception
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "LimitarAccesoObjeto")
            End If
        End Try
    End Sub

#End Region

#End Region

#Region "Construye Comando"

    ''' <summary>
    ''' Builds the DELETE, INSERT and UPDATE commands of adAdaptador from two sources: the live
    ''' schema of TablaAActualizar and the column names of dtTabla. Only schema columns that also
    ''' appear in dtTabla, either bare or as "TABLE.column", become parameters. CampoSIndice must
    ''' hold at least one key, because the DeleteCommand is only assigned inside the key loop.
    ''' </summary>
    Public Shared Sub ConstruyeComando(ByRef adAdaptador As DbDataAdapter, ByVal dtTabla As DataTable, ByVal TablaAActualizar As String, ByVal CampoSIndice() As String, ByVal CamposRelacionados As String, ByVal Conexion As DbConnection, ByVal CampoAutonumericoTraspasado As String)

        Dim ClaveEnTabla As Boolean

        Try
            Dim dsTablaAActualizar As New DataSet
            Dim adEstructura As DbDataAdapter
            Dim dcColumna As DataColumn
            Dim comandoDelete As MySql.Data.MySqlClient.MySqlCommand
            Dim oleDbComandoDelete As OleDb.OleDbCommand
            Dim comandoInsert As MySql.Data.MySqlClient.MySqlCommand
            Dim oleDbComandoInsert As OleDb.OleDbCommand
            Dim comandoUpdate As MySql.Data.MySqlClient.MySqlCommand
            Dim oleDbComandoUpdate As OleDb.OleDbCommand
            Dim CampoSinTabla() As String
            ' ComandoAmpliado becomes a pipe-delimited list of dtTabla's columns. With columns Id
            ' and Nombre it reads "|Id|Nombre|", so searching for "|NOMBRE|" matches whole names
            ' only and never a prefix such as "|NOM|".
            Dim sqlDELETE, sqlINSERT, sqlINSERT_values, sqlUPDATE, CampoConocido, ComandoAmpliado As String

            sqlUPDATE = "UPDATE " & TablaAActualizar & " SET "
            sqlINSERT = "INSERT INTO " & TablaAActualizar & " ("
            sqlINSERT_values = ") VALUES ("
            sqlDELETE = ""
            If Conexion.GetType Is GetType(OleDb.OleDbConnection) Then
                oleDbComandoDelete = New OleDb.OleDbCommand
                oleDbComandoInsert = New OleDb.OleDbCommand
                oleDbComandoUpdate = New OleDb.OleDbCommand
            ElseIf Conexion.GetType Is GetType(MySql.Data.MySqlClient.MySqlConnection) Then
                comandoDelete = New MySql.Data.MySqlClient.MySqlCommand
                comandoInsert = New MySql.Data.MySqlClient.MySqlCommand
                comandoUpdate = New MySql.Data.MySqlClient.MySqlCommand
            Else
                Throw New Exception("Tipo de conexión no soportado")
            End If

            'OK Con la clave primaria, construimos y ejecutamos la instrucción para borrar el registro sobre el que se esta posicionado
            ComandoAmpliado = "|"
            ReDim CampoSinTabla(CampoSIndice.Length - 1)
            For i As Integer = 0 To CampoSIndice.Length - 1
                CampoConocido = CampoSIndice(i)
                ' A key may be qualified, as in "Clientes.Codigo". CampoSinTabla keeps only
                ' "Codigo" for the schema lookup, while the SQL text, the parameter name
                ' "@Clientes.Codigo" and the SourceColumn keep the full text.
                If InStr(CampoConocido, ".") = 0 Then
                    'OK El indice es un campo
                    CampoSinTabla(i) = CampoConocido
                Else
                    CampoSinTabla(i) = CampoConocido.Split(".")(1)
                End If

                ' With keys Codigo and Linea this yields "DELETE FROM T WHERE (Codigo=@Codigo) AND
                ' (Linea=@Linea)".
                If i = 0 Then
                    'OK Si el indice es el campo de la primera posición
                    sqlDELETE = "DELETE FROM " & TablaAActualizar & " WHERE (" & CampoConocido & "=@" & CampoConocido & ")"
                Else
                    sqlDELETE = sqlDELETE & " AND (" & CampoConocido & "=@" & CampoConocido & ")"
                End If
            Next i

            For Each dcColumna In dtTabla.Columns
                ComandoAmpliado = ComandoAmpliado & dcColumna.ColumnName & "|"
            Next dcColumna

            'OK Albergamos la estructura de la tabla
            If Conexion.GetType Is GetType(OleDb.OleDbConnection) Then
                adEstructura = New OleDb.OleDbDataAdapter("SELECT * FROM " & TablaAActualizar, Conexion)
            ElseIf Conexion.GetType Is GetType(MySql.Data.MySqlClient.MySqlConnection) Then
                adEstructura = New MySql.Data.MySqlClient.MySqlDataAdapter("SELECT * FROM " & TablaAActualizar, Conexion)
            Else
                Throw New Exception("Tipo no soportado.")
            End If

            ' Reads only the schema, keyed by the table name, so Tables(TablaAActualizar) below
            ' finds it. TSFillSchema chooses the OleDb or MySQL path by the adapter's exact type.
            TSFillSchema(adEstructura, dsTablaAActualizar, SchemaType.Mapped, TablaAActualizar, 20000)

            If Conexion.GetType Is GetType(OleDb.OleDbConnection) Then
                For i As Integer = 0 To CampoSIndice.Length - 1
                    CampoConocido = CampoSIndice(i)


                    ' Each key parameter takes its type from the database schema, but its
                    ' SourceColumn is the key text, so dtTabla must contain a column with exactly
                    ' that name.
                    oleDbComandoDelete.Parameters.Add("@" & CampoConocido, GetOleDbType(dsTablaAActualizar.Tables(TablaAActualizar).Columns(CampoSinTabla(i)).DataType))
                    oleDbComandoDelete.Parameters("@" & CampoConocido).SourceColumn = CampoConocido
                    oleDbComandoDelete.Parameters("@" & CampoConocido).Value = GetOleDbTypeDefaultValue(dsTablaAActualizar.Tables(TablaAActualizar).Columns(CampoSinTabla(i)).DataType)

                    ' The same command object is assigned on every pass, so after the loop it
                    ' holds one parameter per key.
                    adAdaptador.DeleteCommand = oleDbComandoDelete

                Next i
            ElseIf Conexion.GetType Is GetType(MySql.Data.MySqlClient.MySqlConnection) Then
                For i As Integer = 0 To CampoSIndice.Length - 1
                    CampoConocido = CampoSIndice(i)


                    comandoDelete.Parameters.Add("@" & CampoConocido, GetMySQLType(dsTablaAActualizar.Tables(TablaAActualizar).Columns(CampoSinTabla(i)).DataType))
                    comandoDelete.Parameters("@" & CampoConocido).SourceColumn = CampoConocido
                    comandoDelete.Parameters("@" & CampoConocido).Value = GetMySQLTypeDefaultValue(dsTablaAActualizar.Tables(TablaAActualizar).Columns(CampoSinTabla(i)).DataType)

                    adAdaptador.DeleteCommand = comandoDelete
                Next i
            End If

            'OK Mediante lo que hemos "leido" de la tabla construimos automaticamente las estructuras para actualizar, insertar y borrar datos.
            For Each dcColumna In dsTablaAActualizar.Tables(TablaAActualizar).Columns
                ' ClaveEnTabla is never reset. After the first column matches any key it stays
                ' True, which decides at the next key loop whether key parameters are added to the
                ' UPDATE.
                For i As Integer = 0 To CampoSIndice.Length - 1
                    If CampoSinTabla(i).ToUpper = dcColumna.ColumnName.ToUpper Then
                        ClaveEnTabla = True
                    End If
                Next i
                ' Auto-increment columns are left out of both the SET list and the INSERT list, so
                ' the database assigns their values.
                If Not dcColumna.AutoIncrement Then
                    If InStr(ComandoAmpliado.ToUpper, "|" & dcColumna.ColumnName.ToUpper & "|") > 0 Then
                        CampoConocido = dcColumna.ColumnName
                    ElseIf InStr(ComandoAmpliado.ToUpper, "|" & TablaAActualizar.ToUpper & "." & dcColumna.ColumnName.ToUpper & "|") > 0 Then
                        CampoConocido = TablaAActualizar & "." & dcColumna.ColumnName
                    Else
                        CampoConocido = ""
                    End If
                    If CampoConocido <> "" Then
                        If Conexion.GetType Is GetType(OleDb.OleDbConnection) Then
                            'OK El indice es un campo
                            oleDbComandoInsert.Parameters.Add("@" & CampoConocido, GetOleDbType(dcColumna.DataType))
                            oleDbComandoInsert.Parameters("@" & CampoConocido).SourceColumn = CampoConocido
                            oleDbComandoInsert.Parameters("@" & CampoConocido).Value = GetOleDbTypeDefaultValue(dcColumna.DataType)

                            oleDbComandoUpdate.Parameters.Add("@" & CampoConocido, GetOleDbType(dcColumna.DataType))
                            oleDbComandoUpdate.Parameters("@" & CampoConocido).SourceColumn = CampoConocido
                            oleDbComandoUpdate.Parameters("@" & CampoConocido).Value = GetOleDbTypeDefaultValue(dcColumna.DataType)
                        ElseIf Conexion.GetType Is GetType(MySql.Data.MySqlClient.MySqlConnection) Then
                            comandoInsert.Parameters.Add("@" & CampoConocido, GetMySQLType(dcColumna.DataType))
                            comandoInsert.Parameters("@" & CampoConocido).SourceColumn = CampoConocido
                            comandoInsert.Parameters("@" & CampoConocido).Value = GetMySQLTypeDefaultValue(dcColumna.DataType)

                            comandoUpdate.Parameters.Add("@" & CampoConocido, GetMySQLType(dcColumna.DataType))
                            comandoUpdate.Parameters("@" & CampoConocido).SourceColumn = CampoConocido
                            comandoUpdate.Parameters("@" & CampoConocido).Value = GetMySQLTypeDefaultValue(dcColumna.DataType)
                        End If

                        ' Each list ends with ", ", and the last two characters are cut later. For
                        ' example "UPDATE T SET A=@A, B=@B, " becomes "UPDATE T SET A=@A, B=@B
                        ' WHERE Codigo=@Codigo".
                        sqlUPDATE = sqlUPDATE & CampoConocido & "=@" & CampoConocido & ", "
                        ' The INSERT column list uses the bare schema name, while the value
                        ' placeholder uses CampoConocido, which may be qualified.
                        sqlINSERT = sqlINSERT & dcColumna.ColumnName & ", "
                        sqlINSERT_values = sqlINSERT_values & "@" & CampoConocido & ", "
                    End If
                End If
            Next dcColumna

            For i As Integer = 0 To CampoSIndice.Length - 1
                CampoConocido = CampoSIndice(i)
                If i = 0 Then
                    sqlUPDATE = Mid(sqlUPDATE, 1, Len(sqlUPDATE) - 2) & " WHERE " & CampoConocido & "=@" & CampoConocido
                Else
                    sqlUPDATE = sqlUPDATE & " AND " & CampoConocido & "=@" & CampoConocido
                End If
                If ClaveEnTabla Then
                    CampoConocido = CampoSIndice(i)
                    ' For OleDb the key parameter is appended even when the SET list already holds
                    ' one of the same name. The parameter list then follows the order of the text:
                    ' SET fields first, then the WHERE keys.
                    If Conexion.GetType Is GetType(OleDb.OleDbConnection) Then
                        oleDbComandoUpdate.Parameters.Add("@" & CampoConocido, GetOleDbType(dsTablaAActualizar.Tables(TablaAActualizar).Columns(CampoSinTabla(i)).DataType))
                        oleDbComandoUpdate.Parameters("@" & CampoConocido).SourceColumn = CampoConocido
                        oleDbComandoUpdate.Parameters("@" & CampoConocido).Value = GetOleDbTypeDefaultValue(dsTablaAActualizar.Tables(TablaAActualizar).Columns(CampoSinTabla(i)).DataType)
                    ElseIf Conexion.GetType Is GetType(MySql.Data.MySqlClient.MySqlConnection) AndAlso Not comandoUpdate.Parameters.Contains("@" & CampoConocido) Then
                        ' A key that is not auto-increment is already a parameter of the SET list.
                        comandoUpdate.Parameters.Add("@" & CampoConocido, GetMySQLType(dsTablaAActualizar.Tables(TablaAActualizar).Columns(CampoSinTabla(i)).DataType))
                        comandoUpdate.Parameters("@" & CampoConocido).SourceColumn = CampoConocido
                        comandoUpdate.Parameters("@" & CampoConocido).Value = GetMySQLTypeDefaultValue(dsTablaAActualizar.Tables(TablaAActualizar).Columns(CampoSinTabla(i)).DataType)
                    End If

                End If
            Next i

            ' Joins "INSERT INTO T (A, B" and ") VALUES (@A, @B" after trimming both trailing
            ' separators, giving "INSERT INTO T (A, B) VALUES (@A, @B)".
            sqlINSERT = Mid(sqlINSERT, 1, Len(sqlINSERT) - 2) & Mid(sqlINSERT_values, 1, Len(sqlINSERT_values) - 2) & ")"

            If Conexion.GetType Is GetType(OleDb.OleDbConnection) Then
                'OK Reconstruimos los comandos asociados al DeleteCommand, InsertCommand y UpdateCommand
                adAdaptador.InsertCommand = oleDbComandoInsert
                adAdaptador.UpdateCommand = oleDbComandoUpdate

            ElseIf Conexion.GetType Is GetType(MySql.Data.MySqlClient.MySqlConnection) Then
                adAdaptador.InsertCommand = comandoInsert
                adAdaptador.UpdateCommand = comandoUpdate
            End If

            adAdaptador.DeleteCommand.CommandText = sqlDELETE & ";"
            If CampoAutonumericoTraspasado = "" Then
                adAdaptador.InsertCommand.CommandText = sqlINSERT & ";"
            Else
                ' The generated key is returned as a one-row result aliased to
                ' CampoAutonumericoTraspasado. FirstReturnedRecord then copies it into the
                ' inserted DataRow's column of that name.
                adAdaptador.InsertCommand.CommandText = sqlINSERT & ";" & "SELECT last_insert_id() as " & CampoAutonumericoTraspasado
                adAdaptador.InsertCommand.UpdatedRowSource = UpdateRowSource.FirstReturnedRecord
            End If
            adAdaptador.UpdateCommand.CommandText = sqlUPDATE & ";"

            '*** Solo hace falta conectar con la conexión una vez ya que todas los comandos ejecutan sobre la misma
            adAdaptador.InsertCommand.Connection = Conexion
            adAdaptador.UpdateCommand.Connection = Conexion
            adAdaptador.DeleteCommand.Connection = Conexion

        Catch ex As Exception
            ' Outside service mode the error is only shown. The adapter may then be left with some
            ' commands replaced and others not, and the caller is not told.
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "ConstruyeComando")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps a .NET type to an OleDb parameter type by exact type match; Short is widened to
    ''' Integer. A type not listed reaches End Function and returns the enum's zero value.
    ''' </summary>
    Public Shared Function GetOleDbType(ByVal sysType As Type) As OleDb.OleDbType
        If sysType Is GetType(String) Then Return OleDb.OleDbType.VarChar
        If sysType Is GetType(Integer) Then Return OleDb.OleDbType.Integer
        If sysType Is GetType(Short) Then Return OleDb.OleDbType.Integer
        If sysType Is GetType(Int32) Then Return OleDb.OleDbType.Integer
        If sysType Is GetType(Int64) Then Return OleDb.OleDbType.BigInt
        If sysType Is GetType(Boolean) Then Return OleDb.OleDbType.Boolean
        If sysType Is GetType(Date) Then Return OleDb.OleDbType.Date
        If sysType Is GetType([Char]) Then Return OleDb.OleDbType.Char
        If sysType Is GetType([Decimal]) Then Return OleDb.OleDbType.Decimal
        If sysType Is GetType(Double) Then Return OleDb.OleDbType.Double
        If sysType Is GetType(Single) Then Return OleDb.OleDbType.Single
        If sysType Is GetType(Byte()) Then Return OleDb.OleDbType.Binary
        If sysType Is GetType([Guid]) Then Return OleDb.OleDbType.Guid
    End Function

    ''' <summary>
    ''' Supplies the initial Value for each generated parameter; the adapter replaces it from
    ''' SourceColumn on each row. Date and any unlisted type give Nothing.
    ''' </summary>
    Public Shared Function GetOleDbTypeDefaultValue(ByVal sysType As Type) As Object
        If sysType Is GetType(String) Then Return ""
        If sysType Is GetType(Integer) Or sysType Is GetType(Short) Or sysType Is GetType(Long) Or sysType Is GetType(Int32) Then Return 0
        If sysType Is GetType(Boolean) Then Return False
        If sysType Is GetType(Date) Then Return Nothing
        If sysType Is GetType([Char]) Then Return ""
        If sysType Is GetType([Decimal]) Then Return 0
        If sysType Is GetType(Double) Then Return 0
        If sysType Is GetType(Single) Then Return 0
        If sysType Is GetType(Byte()) Then Return 0
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a .NET type to a MySQL parameter type by exact match. Integer maps to Int64, and both
    ''' Boolean and Char map to Byte. Types not listed, such as Short or Long, return the enum's
    ''' zero value.
    ''' </summary>
    Public Shared Function GetMySQLType(ByVal sysType As Type) As MySql.Data.MySqlClient.MySqlDbType
        If sysType Is GetType(String) Then Return MySql.Data.MySqlClient.MySqlDbType.VarChar
        If sysType Is GetType(Integer) Then Return MySql.Data.MySqlClient.MySqlDbType.Int64
        If sysType Is GetType(Boolean) Then Return MySql.Data.MySqlClient.MySqlDbType.Byte
        If sysType Is GetType(Date) Then Return MySql.Data.MySqlClient.MySqlDbType.Datetime
        If sysType Is GetType([Char]) Then Return MySql.Data.MySqlClient.MySqlDbType.Byte
        If sysType Is GetType([Decimal]) Then Return MySql.Data.MySqlClient.MySqlDbType.Decimal
        If sysType Is GetType(Double) Then Return MySql.Data.MySqlClient.MySqlDbType.Double
        If sysType Is GetType(Single) Then Return MySql.Data.MySqlClient.MySqlDbType.LongBlob
        If sysType Is GetType(Byte()) Then Return MySql.Data.MySqlClient.MySqlDbType.Binary
        If sysType Is GetType([Guid]) Then Return MySql.Data.MySqlClient.MySqlDbType.Guid
    End Function


#End Region

#End Region

End Class
