' Wraps DataAdapter FillSchema, Fill and Update calls for OleDb, SqlClient and MySQL so that a
' failing call is retried every 100 ms until a time budget runs out; the budget is measured by a
' Stopwatch started before the first attempt. Before running, most methods turn every double quote
' in the adapter's command texts into a single quote, which changes the caller's command objects
' for good. The OleDb methods retry only when EsErrorTipoBloqueo returns True for the first
' error's NativeError, while the SqlClient and MySQL methods retry any exception. TSFill and
' TSUpdate, when given a base adapter type, dispatch on the exact runtime type. The
' TSUpdateConTransaccion methods run each attempt in its own transaction, on a connection they
' close only if they opened it.
Imports C1.Win.C1TrueDBGrid
Imports C1.Win.C1Input
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class clFuncionesGenericas


    Public Shared Sub TSFillSchema(Adaptador As OleDb.OleDbDataAdapter, Datos As DataSet, TipoEsquema As SchemaType, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 20000)
        Dim Cronometro As New Stopwatch

        Try
            Do
                ' Only OleDbException is caught here; any other exception leaves the loop at once,
                ' with no retry.
                Try

                    ' Start runs on every pass, but Start on a running Stopwatch does nothing, so
                    ' elapsed time still counts from the first attempt and includes the 100 ms
                    ' sleeps.
                    Cronometro.Start()

                    ' Every double quote becomes a single quote, so WHERE Nombre = "Ana" is sent
                    ' as WHERE Nombre = 'Ana'; this repeats on each retry but changes nothing
                    ' after the first pass.
                    Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")

                    Adaptador.FillSchema(Datos, TipoEsquema, NombreTabla)
                    Exit Do
                Catch exOleDB As OleDb.OleDbException

                    ' Only the first entry of Errors is examined; when EsErrorTipoBloqueo returns
                    ' True for its NativeError the call is retried, otherwise it is rethrown at
                    ' once under an OledDbException prefix.
                    If EsErrorTipoBloqueo(exOleDB.Errors(0).NativeError) Then

                        ' The budget is checked only after a failure, so one last attempt may
                        ' start just under the limit; with 20000 ms and instant failures that is
                        ' about 200 attempts before the timeout exception.
                        If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                            ' The message is pipe-separated, as prefix, NativeError:code, then the
                            ' provider's message, and the OleDbException is kept as
                            ' InnerException.
                            Throw New Exception("TS:TiempoSobrepasado|NativeError:" & exOleDB.Errors(0).NativeError.ToString & "|" & exOleDB.Message, exOleDB)
                        End If
                    Else
                        Throw New Exception("OledDbException|NativeError:" & exOleDB.Errors(0).NativeError.ToString & "|" & exOleDB.Message, exOleDB)
                    End If

                    ' Waits 100 ms between attempts; DoEvents then pumps pending Windows messages,
                    ' so UI event handlers can run while this call is still in progress.
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop

        Finally
            ' Errors from stopping the Stopwatch are swallowed so they cannot replace an exception
            ' that is already leaving the method.
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the OleDb overload, every exception is retried, the quote replacement runs once
    ''' before the loop, and the default budget is 2500 ms, about 25 attempts when each failure is
    ''' instant.
    ''' </summary>
    Public Shared Sub TSFillSchema(Adaptador As SqlClient.SqlDataAdapter, Datos As DataSet, TipoEsquema As SchemaType, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 2500)
        Dim Cronometro As New Stopwatch

        Try
            Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")

            Do
                Try
                    Cronometro.Start()


                    Adaptador.FillSchema(Datos, TipoEsquema, NombreTabla)
                    Exit Do
                Catch ex As Exception

                    If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                        ' Once the budget is spent the last exception is rethrown as it is, with
                        ' no wrapping.
                        Throw ex
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop

        Finally
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Same retry policy as the SqlClient overload, except that the quote replacement is skipped
    ''' when the adapter has no SelectCommand.
    ''' </summary>
    Public Shared Sub TSFillSchemaMySQL(Adaptador As MySqlDataAdapter, Datos As DataSet, TipoEsquema As SchemaType, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 2500)
        Dim Cronometro As New Stopwatch

        Try
            If Adaptador.SelectCommand IsNot Nothing Then
                Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")
            End If

            Do
                Try
                    Cronometro.Start()


                    Adaptador.FillSchema(Datos, TipoEsquema, NombreTabla)
                    Exit Do
                Catch ex As Exception

                    If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                        Throw ex
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop

        Finally
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Dispatch compares the exact runtime type, so a subclass of either adapter, and any
    ''' SqlDataAdapter, ends in the Tipo no soportado exception.
    ''' </summary>
    Public Shared Sub TSFill(Adaptador As Common.DbDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 20000)
        If Adaptador.GetType Is GetType(System.Data.OleDb.OleDbDataAdapter) Then
            Dim AdaptadorT As OleDb.OleDbDataAdapter = Adaptador
            TSFill(AdaptadorT, Datos, NombreTabla, MiliSegundosReintentos)
        ElseIf Adaptador.GetType Is GetType(MySqlDataAdapter) Then
            Dim AdaptadorT As MySqlDataAdapter = Adaptador
            ' MiliSegundosReintentos is not passed on here, so the MySQL path always uses its own
            ' 2500 ms default.
            TSFillMySQL(AdaptadorT, Datos, NombreTabla)
        Else
            Throw New Exception("Tipo no soportado")
        End If
    End Sub
    ''' <summary>
    ''' Leaves the command text as given, unlike the other Fill overloads; retries follow the same
    ''' EsErrorTipoBloqueo rule as TSFillSchema, and the clock starts once before the loop.
    ''' </summary>
    Public Shared Sub TSFill(Adaptador As OleDb.OleDbDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 20000)
        Dim Cronometro As New Stopwatch

        Try

            Cronometro.Start()
            Do
                Try

                    Adaptador.Fill(Datos, NombreTabla)
                    Exit Do
                Catch exOleDB As OleDb.OleDbException

                    If EsErrorTipoBloqueo(exOleDB.Errors(0).NativeError) Then

                        If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                            Throw New Exception("TS:TiempoSobrepasado|NativeError:" & exOleDB.Errors(0).NativeError.ToString & "|" & exOleDB.Message, exOleDB)
                        End If
                    Else
                        Throw New Exception("OledDbException|NativeError:" & exOleDB.Errors(0).NativeError.ToString & "|" & exOleDB.Message, exOleDB)
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop
        Catch ex As Exception
            ' Every failure, including the TS:TiempoSobrepasado and OledDbException ones built
            ' above, is wrapped again with the SELECT text, whether Adaptador and Datos are
            ' Nothing, and the table name; the new exception carries no InnerException, so the
            ' first error survives only in its message.
            Dim Sql As String = ""
            ' Reading the command text can itself fail, for example when Adaptador is Nothing; the
            ' SQL part of the message is then empty.
            Try
                Sql = Adaptador.SelectCommand.CommandText
            Catch ex2 As Exception

            End Try

            Throw New Exception(ex.Message + vbCrLf + "Adaptador.Selectcommand.Commandtext= " + Sql + " Adaptador Nothing=" + (Adaptador Is Nothing).ToString + " Datos Nothing=" + (Datos Is Nothing).ToString + " NombreTabla = " + NombreTabla)
        Finally
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Retries any exception for up to 2500 ms by default, then wraps the last one in the same
    ''' diagnostic message as the OleDb overload.
    ''' </summary>
    Public Shared Sub TSFill(Adaptador As SqlClient.SqlDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 2500)
        Dim Cronometro As New Stopwatch

        Try
            Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")

            Cronometro.Start()
            Do
                Try


                    Adaptador.Fill(Datos, NombreTabla)
                    Exit Do
                Catch ex As Exception

                    If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                        Throw ex
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop
        Catch ex As Exception
            Dim Sql As String = ""
            Try
                Sql = Adaptador.SelectCommand.CommandText
            Catch ex2 As Exception

            End Try

            Throw New Exception(ex.Message + vbCrLf + "Adaptador.Selectcommand.Commandtext= " + Sql + " Adaptador Nothing=" + (Adaptador Is Nothing).ToString + " Datos Nothing=" + (Datos Is Nothing).ToString + " NombreTabla = " + NombreTabla)
        Finally
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the SqlClient Fill, with MySQL types and one exception type excluded from
    ''' retrying.
    ''' </summary>
    Public Shared Sub TSFillMySQL(Adaptador As MySqlDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 2500)
        Dim Cronometro As New Stopwatch

        Try
            Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")

            Cronometro.Start()
            Do
                Try


                    Adaptador.Fill(Datos, NombreTabla)
                    Exit Do
                Catch ex As ConstraintException
                    ' A ConstraintException skips the retry and goes straight to the outer
                    ' handler, which wraps it with the diagnostic text.
                    Throw ex
                Catch ex As Exception

                    If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                        Throw ex
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop
        Catch ex As Exception
            Dim Sql As String = ""
            Try
                Sql = Adaptador.SelectCommand.CommandText
            Catch ex2 As Exception

            End Try

            Throw New Exception(ex.Message + vbCrLf + "Adaptador.Selectcommand.Commandtext= " + Sql + " Adaptador Nothing=" + (Adaptador Is Nothing).ToString + " Datos Nothing=" + (Datos Is Nothing).ToString + " NombreTabla = " + NombreTabla)
        Finally
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Each attempt begins a transaction, binds it to every command present, runs Update, commits
    ''' and only then accepts the rows. A failed attempt is rolled back before the retry decision,
    ''' and a non-retried OleDb error or any other exception ends the call after that rollback.
    ''' </summary>
    Public Shared Sub TSUpdateConTransaccion(Conexion As OleDb.OleDbConnection, Adaptador As OleDb.OleDbDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 20000)
        Dim AbrirConexion = False
        Dim Cronometro As New Stopwatch
        Dim Transaction As System.Data.OleDb.OleDbTransaction = Nothing
        Dim Rollback As Boolean
        Try


            Cronometro.Start()
            Do
                Try

                    ' Placed inside the loop, so it runs on every attempt; after the first attempt
                    ' no double quotes remain to replace.
                    If Adaptador.SelectCommand IsNot Nothing Then
                        Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")
                    End If

                    If Adaptador.UpdateCommand IsNot Nothing Then
                        Adaptador.UpdateCommand.CommandText = Adaptador.UpdateCommand.CommandText.Replace("""", "'")
                    End If

                    If Adaptador.InsertCommand IsNot Nothing Then
                        Adaptador.InsertCommand.CommandText = Adaptador.InsertCommand.CommandText.Replace("""", "'")
                    End If

                    If Adaptador.DeleteCommand IsNot Nothing Then
                        Adaptador.DeleteCommand.CommandText = Adaptador.DeleteCommand.CommandText.Replace("""", "'")
                    End If


                    ' AbrirConexion records that this method opened the connection. The connection
                    ' then stays open across retries and is closed in Finally.
                    If Conexion.State = ConnectionState.Closed Then
                        Conexion.Open()
                        AbrirConexion = True
                    End If

                    ' Each attempt begins its own transaction on the shared connection.
                    Transaction = Conexion.BeginTransaction()

                    ' Every command the adapter may run must carry the transaction, because the
                    ' provider rejects commands on a connection with a pending transaction unless
                    ' they are enlisted in it.
                    Adaptador.SelectCommand.Transaction = Transaction
                    If Not IsNothing(Adaptador.UpdateCommand) Then
                        Adaptador.UpdateCommand.Transaction = Transaction
                    End If
                    If Not IsNothing(Adaptador.InsertCommand) Then
                        Adaptador.InsertCommand.Transaction = Transaction
                    End If

                    If Not IsNothing(Adaptador.DeleteCommand) Then
                        Adaptador.DeleteCommand.Transaction = Transaction
                    End If


                    ' Set only now, so a failure while opening the connection or binding commands
                    ' triggers no rollback; from here on, a failure rolls this transaction back
                    ' once.
                    Rollback = True
                    ' Rows are accepted only after the commit, so a retry after a rollback sends
                    ' every change again.
                    Adaptador.AcceptChangesDuringUpdate = False
                    Adaptador.Update(Datos, NombreTabla)
                    Transaction.Commit()
                    ' After the commit, AcceptChanges marks the rows Unchanged and removes the
                    ' Deleted ones, so a later call does not send them again.
                    Datos.Tables(NombreTabla).AcceptChanges()
                    Exit Do
                Catch e As OleDb.OleDbException
                    If Rollback Then
                        Transaction.Rollback()
                        ' Cleared so that a failure early in the next attempt, before a new
                        ' transaction is bound, does not roll back the already finished one again.
                        Rollback = False
                    End If

                    If EsErrorTipoBloqueo(e.Errors(0).NativeError) Then

                        If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                            ' Only lock-type errors reach this check, and only after their
                            ' transaction has been rolled back.
                            Throw New Exception("TS:TiempoSobrepasado|NativeError:" & e.Errors(0).NativeError.ToString & "|" & e.Message, e)
                        End If
                    Else
                        ' Any other OleDb error is wrapped and rethrown after the rollback, with
                        ' no retry.
                        Throw New Exception("OledDbException|NativeError:" & e.Errors(0).NativeError.ToString & "|" & e.Message, e)
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                Catch eOtra As Exception
                    ' Any other error is rolled back as well before it reaches the caller.
                    If Rollback Then Transaction.Rollback()
                    Throw
                End Try
            Loop

        Finally
            ' Set back to True whatever value the caller had before, so afterwards the adapter
            ' accepts changes during Update again.
            Adaptador.AcceptChangesDuringUpdate = True
            ' Only a connection opened by this call is closed; one the caller passed in already
            ' open stays open.
            If AbrirConexion Then
                Try
                    Conexion.Close()
                Catch ex As Exception

                End Try

            End If
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Same transaction flow as the OleDb overload, but the quotes are replaced once before the
    ''' loop, and every exception is rolled back and retried until the budget runs out, then
    ''' rethrown unwrapped.
    ''' </summary>
    Public Shared Sub TSUpdateConTransaccion(Conexion As SqlClient.SqlConnection, Adaptador As SqlClient.SqlDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 20000)
        Dim AbrirConexion = False
        Dim Cronometro As New Stopwatch
        Dim Transaction As SqlClient.SqlTransaction = Nothing
        Dim Rollback As Boolean
        Try
            If Not IsNothing(Adaptador.SelectCommand) Then
                Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.UpdateCommand) Then
                Adaptador.UpdateCommand.CommandText = Adaptador.UpdateCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.InsertCommand) Then
                Adaptador.InsertCommand.CommandText = Adaptador.InsertCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.DeleteCommand) Then
                Adaptador.DeleteCommand.CommandText = Adaptador.DeleteCommand.CommandText.Replace("""", "'")
            End If

            Cronometro.Start()
            Do
                Try
                    ' On a retry the connection is already open, so it is not reopened, and
                    ' AbrirConexion keeps the True set on the first attempt.
                    If Conexion.State = ConnectionState.Closed Then
                        Conexion.Open()
                        AbrirConexion = True
                    End If

                    Transaction = Conexion.BeginTransaction()

                    Adaptador.SelectCommand.Transaction = Transaction
                    If Not IsNothing(Adaptador.UpdateCommand) Then
                        Adaptador.UpdateCommand.Transaction = Transaction
                    End If
                    If Not IsNothing(Adaptador.InsertCommand) Then
                        Adaptador.InsertCommand.Transaction = Transaction
                    End If

                    If Not IsNothing(Adaptador.DeleteCommand) Then
                        Adaptador.DeleteCommand.Transaction = Transaction
                    End If


                    Rollback = True
                    ' Rows are accepted only after the commit, so a retry after a rollback sends
                    ' every change again.
                    Adaptador.AcceptChangesDuringUpdate = False
                    Adaptador.Update(Datos, NombreTabla)
                    Transaction.Commit()
                    Datos.Tables(NombreTabla).AcceptChanges()
                    Exit Do
                Catch ex As Exception
                    If Rollback Then
                        Transaction.Rollback()
                        Rollback = False
                    End If
                    ' Checked after the rollback, so a rolled-back attempt is finished before the
                    ' exception leaves; with the 20000 ms default and quick failures this allows
                    ' about 200 attempts.
                    If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                        Throw ex
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop

        Finally
            Adaptador.AcceptChangesDuringUpdate = True
            If AbrirConexion Then
                Try
                    Conexion.Close()
                Catch ex As Exception

                End Try

            End If
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Follows the SqlClient overload step by step with MySQL types, but its default budget is 2500
    ''' ms.
    ''' </summary>
    Public Shared Sub TSUpdateConTransaccionMySQL(Conexion As MySqlConnection, Adaptador As MySqlDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 2500)
        Dim AbrirConexion = False
        Dim Cronometro As New Stopwatch
        Dim Transaction As MySqlTransaction = Nothing
        Dim Rollback As Boolean
        Try
            If Not IsNothing(Adaptador.SelectCommand) Then
                Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.UpdateCommand) Then
                Adaptador.UpdateCommand.CommandText = Adaptador.UpdateCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.InsertCommand) Then
                Adaptador.InsertCommand.CommandText = Adaptador.InsertCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.DeleteCommand) Then
                Adaptador.DeleteCommand.CommandText = Adaptador.DeleteCommand.CommandText.Replace("""", "'")
            End If

            Cronometro.Start()
            Do
                Try
                    If Conexion.State = ConnectionState.Closed Then
                        Conexion.Open()
                        AbrirConexion = True
                    End If

                    Transaction = Conexion.BeginTransaction()

                    Adaptador.SelectCommand.Transaction = Transaction
                    If Not IsNothing(Adaptador.UpdateCommand) Then
                        Adaptador.UpdateCommand.Transaction = Transaction
                    End If
                    If Not IsNothing(Adaptador.InsertCommand) Then
                        Adaptador.InsertCommand.Transaction = Transaction
                    End If

                    If Not IsNothing(Adaptador.DeleteCommand) Then
                        Adaptador.DeleteCommand.Transaction = Transaction
                    End If


                    Rollback = True
                    ' Rows are accepted only after the commit, so a retry after a rollback sends
                    ' every change again.
                    Adaptador.AcceptChangesDuringUpdate = False
                    Adaptador.Update(Datos, NombreTabla)
                    Transaction.Commit()
                    Datos.Tables(NombreTabla).AcceptChanges()
                    Exit Do
                Catch ex As Exception
                    If Rollback Then
                        Transaction.Rollback()
                        Rollback = False
                    End If
                    ' The rollback has already run, so when the budget is spent the last exception
                    ' leaves with no transaction pending from this attempt.
                    If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                        Throw ex
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop

        Finally
            Adaptador.AcceptChangesDuringUpdate = True
            If AbrirConexion Then
                Try
                    Conexion.Close()
                Catch ex As Exception

                End Try

            End If
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Takes the broader DataAdapter type but applies the same exact-type rule as TSFill;
    ''' SqlDataAdapter and subclasses are rejected.
    ''' </summary>
    Public Shared Sub TSUpdate(Adaptador As Common.DataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 20000)
        If Adaptador.GetType Is GetType(OleDb.OleDbDataAdapter) Then
            Dim AdaptadorT As OleDb.OleDbDataAdapter = Adaptador
            TSUpdate(AdaptadorT, Datos, NombreTabla, MiliSegundosReintentos)
        ElseIf Adaptador.GetType Is GetType(MySqlDataAdapter) Then
            Dim AdaptadorT As MySqlDataAdapter = Adaptador
            ' As in TSFill, the timeout is not forwarded, so MySQL updates use the 2500 ms
            ' default.
            TSUpdateMySQL(AdaptadorT, Datos, NombreTabla)
        Else
            Throw New Exception("Tipo no soportado")
        End If
    End Sub
    ''' <summary>
    ''' No transaction is used, so rows Update wrote before a failure stay in the database; with
    ''' AcceptChangesDuringUpdate True those rows are already Unchanged, so a retry sends only the
    ''' rest.
    ''' </summary>
    Public Shared Sub TSUpdate(Adaptador As OleDb.OleDbDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 20000)
        Dim Cronometro As New Stopwatch

        Try


            Cronometro.Start()
            Do
                Try
                    If Not IsNothing(Adaptador.SelectCommand) Then
                        Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")
                    End If

                    If Not IsNothing(Adaptador.UpdateCommand) Then
                        Adaptador.UpdateCommand.CommandText = Adaptador.UpdateCommand.CommandText.Replace("""", "'")
                    End If

                    If Not IsNothing(Adaptador.InsertCommand) Then
                        Adaptador.InsertCommand.CommandText = Adaptador.InsertCommand.CommandText.Replace("""", "'")
                    End If

                    If Not IsNothing(Adaptador.DeleteCommand) Then
                        Adaptador.DeleteCommand.CommandText = Adaptador.DeleteCommand.CommandText.Replace("""", "'")
                    End If

                    Adaptador.Update(Datos, NombreTabla)
                    Exit Do
                Catch exOleDB As OleDb.OleDbException

                    ' Same retry rule as the other OleDb methods: only lock-type errors wait and
                    ' retry, and all others are wrapped and thrown at once.
                    If EsErrorTipoBloqueo(exOleDB.Errors(0).NativeError) Then

                        If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                            Throw New Exception("TS:TiempoSobrepasado|NativeError:" & exOleDB.Errors(0).NativeError.ToString & "|" & exOleDB.Message, exOleDB)
                        End If
                    Else
                        Throw New Exception("OledDbException|NativeError:" & exOleDB.Errors(0).NativeError.ToString & "|" & exOleDB.Message, exOleDB)
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop

        Finally
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Retries every exception, with a 20000 ms default here, unlike the 2500 ms of the SqlClient
    ''' Fill methods.
    ''' </summary>
    Public Shared Sub TSUpdate(Adaptador As SqlClient.SqlDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 20000)
        Dim Cronometro As New Stopwatch

        Try
            If Not IsNothing(Adaptador.SelectCommand) Then
                Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.UpdateCommand) Then
                Adaptador.UpdateCommand.CommandText = Adaptador.UpdateCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.InsertCommand) Then
                Adaptador.InsertCommand.CommandText = Adaptador.InsertCommand.CommandText.Replace("""", "'")
            End If

            If Not IsNothing(Adaptador.DeleteCommand) Then
                Adaptador.DeleteCommand.CommandText = Adaptador.DeleteCommand.CommandText.Replace("""", "'")
            End If

            Cronometro.Start()
            Do
                Try

                    Adaptador.Update(Datos, NombreTabla)
                    Exit Do
                Catch ex As Exception
                    If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                        Throw ex
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop

        Finally
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Target of the TSUpdate dispatch for MySQL adapters; it retries any exception and rethrows
    ''' the last one unwrapped.
    ''' </summary>
    Public Shared Sub TSUpdateMySQL(Adaptador As MySqlDataAdapter, Datos As DataSet, NombreTabla As String, Optional MiliSegundosReintentos As Integer = 2500)
        Dim Cronometro As New Stopwatch

        Try
            If Adaptador.SelectCommand IsNot Nothing Then
                Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace("""", "'")
            End If

            If Adaptador.UpdateCommand IsNot Nothing Then
                Adaptador.UpdateCommand.CommandText = Adaptador.UpdateCommand.CommandText.Replace("""", "'")
            End If

            If Adaptador.InsertCommand IsNot Nothing Then
                Adaptador.InsertCommand.CommandText = Adaptador.InsertCommand.CommandText.Replace("""", "'")
            End If


            If Adaptador.DeleteCommand IsNot Nothing Then
                Adaptador.DeleteCommand.CommandText = Adaptador.DeleteCommand.CommandText.Replace("""", "'")
            End If

            Cronometro.Start()
            Do
                Try

                    Adaptador.Update(Datos, NombreTabla)
                    Exit Do
                Catch ex As Exception
                    ' With the 2500 ms default and instant failures, about 25 attempts run before
                    ' the last exception is rethrown.
                    If Cronometro.ElapsedMilliseconds > MiliSegundosReintentos Then
                        Throw ex
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()

                End Try
            Loop

        Finally
            Try
                Cronometro.Stop()
            Catch ex As Exception

            End Try
        End Try

    End Sub

End Class
