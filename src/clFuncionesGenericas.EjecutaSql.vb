' Provides shared helpers: a directory copier with optional progress bar and cancellation, a
' routine that appends a check letter to a number chosen by the number Mod 23, a toolbar placer,
' and a family of EjecutaSql routines that run non-query SQL on OleDb, SQL Server and MySQL
' connections. Each SQL routine that receives a connection to manage opens it only when it finds
' it closed, and closes only what it opened, so callers may pass either state. When Mostrar_Error
' is set and EsServicio is false, an error goes to a message box and the routine returns False;
' otherwise it is rethrown as a new exception. The command-based routines loop, retrying lock
' errors until a millisecond budget counted from the first attempt is exceeded.
Imports MySql.Data
Imports System.IO

Partial Public Class clFuncionesGenericas

#Region "Funciones"

    ''' <summary>
    ''' Copies the files of DirectorioOrigen into DirectorioDestino. With Recursivo it calls itself
    ''' for every subdirectory before copying the current level's files. The progress arguments are
    ''' ByRef and passed down unchanged, so every level shares one bar, one label and one file
    ''' count. Cancellation is read from BarraProgreso.Tag equal to "CANCELAR", checked on entry,
    ''' after each nested call and after each file.
    ''' </summary>
    Public Shared Sub CopiaDirectorio(ByVal DirectorioOrigen As String, _
                        ByVal DirectorioDestino As String, _
                        ByVal Recursivo As Boolean, _
                        ByVal SobreEscribir As Boolean, _
                        Optional ByRef EtiquetaProgreso As Label = Nothing, _
                        Optional ByRef BarraProgreso As ProgressBar = Nothing, _
                        Optional ByRef NumeroFicherosACopiar As Integer = 0, _
                        Optional ByRef OmitirBloqueados As Boolean = False)

        ' A cancel already requested stops before the destination folder is created.
        If Not BarraProgreso Is Nothing Then
            If BarraProgreso.Tag = "CANCELAR" Then Exit Sub
        End If

        'El uso de DirectoryInfo solo sirve para construir el arbol, 
        'no se puede usar para copiar los archivos ya que están bloqueados, 
        'en ese caso se produciría un error y solo podemos omitir los bloqueados
        Dim d As DirectoryInfo
        Dim df As FileInfo
        Try

            ' The file total is computed only once: the outermost call finds zero and stores the
            ' count in the ByRef argument, so nested calls see a nonzero value and leave Maximum
            ' alone. Without a bar the count is never taken.
            If Not BarraProgreso Is Nothing And NumeroFicherosACopiar = 0 Then
                NumeroFicherosACopiar = ObtieneNumeroFicheros(DirectorioOrigen)
                BarraProgreso.Maximum = NumeroFicherosACopiar
            End If

            ' Both paths must end in the separator because each file's target path is built by
            ' replacing the source prefix with the destination prefix; with "C:\a\" and "D:\b\",
            ' "C:\a\x.txt" becomes "D:\b\x.txt".
            If Not DirectorioOrigen.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then DirectorioOrigen += System.IO.Path.DirectorySeparatorChar
            If Not DirectorioDestino.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then DirectorioDestino += System.IO.Path.DirectorySeparatorChar

            d = New DirectoryInfo(DirectorioDestino) 'Creamos el directorio destino en caso que no exista
            If Not d.Exists Then d.Create()
            d = Nothing

            Dim dirs As String()

            'Hemos de pasar el DirectoryInfo, es decir el nombre del directorio
            'Para que DirectoryInfo indica el nombre con el tipo de barra del sistema operativo
            If Recursivo Then
                dirs = Directory.GetDirectories(DirectorioOrigen)
                For Each dir As String In dirs
                    Dim di As DirectoryInfo = New DirectoryInfo(dir)
                    ' Each subfolder is recreated under the destination with the same name, then
                    ' filled by the nested call with the same flags and shared progress state.
                    d = New DirectoryInfo(DirectorioDestino + di.Name)
                    If Not d.Exists Then d.Create()
                    CopiaDirectorio(di.FullName, d.FullName, Recursivo, SobreEscribir, EtiquetaProgreso, BarraProgreso, NumeroFicherosACopiar, OmitirBloqueados)
                    ' A cancel seen in a nested level ends this level too, before anything more
                    ' is created or copied.
                    If Not BarraProgreso Is Nothing AndAlso BarraProgreso.Tag = "CANCELAR" Then Exit Sub
                    di = Nothing
                    d = Nothing
                Next
            End If

            Dim ficheros As String()
            ficheros = Directory.GetFiles(DirectorioOrigen)
            For Each file As String In ficheros
                Dim fi As FileInfo = New FileInfo(file)
                df = New FileInfo(Replace(file, DirectorioOrigen, DirectorioDestino))
                If Not EtiquetaProgreso Is Nothing Then EtiquetaProgreso.Text = "Copiando " & fi.FullName & " ..."
                ' A missing target is always copied; an existing target of a different length is
                ' overwritten only when SobreEscribir is set; an existing target of equal length
                ' is skipped even with SobreEscribir, so a changed file that keeps its size is not
                ' recopied.
                If Not df.Exists Then
                    Try
                        fi.CopyTo(df.FullName, SobreEscribir)
                    Catch ex As Exception
                        If Not OmitirBloqueados Then
                            Throw New Exception(ex.Message, ex)
                        End If
                    End Try
                ElseIf fi.Length <> df.Length And SobreEscribir Then
                    Try
                        fi.CopyTo(df.FullName, SobreEscribir)
                    Catch ex As Exception
                        If Not OmitirBloqueados Then
                            Throw New Exception(ex.Message, ex)
                        End If
                    End Try
                ElseIf fi.Length <> df.Length And Not SobreEscribir Then
                End If
                ' DoEvents lets the window process pending messages between files, and the Tag is
                ' read right after it, so a cancel set in that time stops before the next file.
                ' The bar advances for every file examined, copied or skipped, capped at Maximum.
                Application.DoEvents()
                If Not BarraProgreso Is Nothing Then
                    If BarraProgreso.Tag = "CANCELAR" Then Exit Sub
                    BarraProgreso.Value = Math.Min(BarraProgreso.Maximum, BarraProgreso.Value + 1)
                End If
                fi = Nothing
                df = Nothing
            Next
        Catch ex As Exception
            ' Every level wraps again as the error passes up, so an error raised two folders below
            ' the first call carries the "Error en Copiadirectorio." prefix three times.
            Throw New Exception("Error en Copiadirectorio. " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the digits of DNI followed by a check letter, or the cleaned text unchanged when it
    ''' does not start and end with a digit. The input is upper-cased and reduced to ASCII digits
    ''' and letters A to Z, so separators vanish; "12.345.678-z" becomes "12345678Z", whose last
    ''' character is not a digit, so it is returned as is.
    ''' </summary>
    Public Shared Function CalculoLetraCif(ByVal DNI As String) As String

        Dim Ocurrencia As Integer
        Dim Resultado As String
        Resultado = ""
        Dim NumerosDNI As String
        NumerosDNI = ""
        Dim I As Integer
        Dim NIF As Integer
        Dim Cadena As String
        Dim Caracteres As String

        Caracteres = "TRWAGMYFPDXBNJZSQVHLCKE"

        NIF = Len(DNI)

        If NIF = 0 Then Return DNI

        DNI = DNI.ToUpper

        For I = 1 To NIF
            If (Asc(Mid(DNI, I, 1)) >= 48 And Asc(Mid(DNI, I, 1)) <= 57) Or (Asc(Mid(DNI, I, 1)) >= 65 And Asc(Mid(DNI, I, 1)) <= 90) Then
                Resultado = Resultado & Mid(DNI, I, 1)
            End If
        Next

        NIF = Len(Resultado)

        ' When the text is empty after cleaning, or starts or ends in a non-digit, it is returned
        ' without any letter added; "X1234567L" comes back unchanged.
        If NIF = 0 Then Return Resultado
        If Asc(Mid(Resultado, 1, 1)) < 48 Or Asc(Mid(Resultado, 1, 1)) > 57 Then Return Resultado
        If Asc(Mid(Resultado, NIF, 1)) < 48 Or Asc(Mid(Resultado, NIF, 1)) > 57 Then Return Resultado

        ' Ocurrencia turns to 1 at the first non-zero digit, so leading zeros are dropped and
        ' every later digit is kept, while letters inside the number are discarded; "0012A345"
        ' gives "12345".
        Ocurrencia = 0
        For I = 1 To NIF

            If Ocurrencia Or (Asc(Mid(Resultado, I, 1)) <> 48) Then
                If Asc(Mid(Resultado, I, 1)) >= 48 And Asc(Mid(Resultado, I, 1)) <= 57 Then
                    NumerosDNI = NumerosDNI & Mid(Resultado, I, 1)
                End If
                Ocurrencia = 1
            End If

        Next

        ' A number made only of zeros leaves nothing here, so "000" returns an empty string
        ' instead of a letter.
        If Trim(NumerosDNI) = "" Then Return NumerosDNI

        ' The letter is taken from Caracteres at position (number Mod 23) + 1, because Mid is
        ' 1-based. For example, 12345678 Mod 23 = 14, so the 15th letter "Z" is used and
        ' "12345678Z" is returned.
        Cadena = Mid(Caracteres, Val(NumerosDNI) Mod 23 + 1, 1)
        Return NumerosDNI & Cadena

    End Function

    ''' <summary>
    ''' Adds the toolbar object to the form and pins it to the top-left corner. The parameter is
    ''' typed Object, so Top, Left and Anchor are resolved late at run time, and Controls.Add
    ''' accepts it only if it is a Control.
    ''' </summary>
    Public Shared Sub AgregaBarraGenerica(ByRef Formulario As Form, ByRef tlbBarraGenerica As Object)

        Formulario.Controls.Add(tlbBarraGenerica)

        tlbBarraGenerica.Top = 0
        tlbBarraGenerica.Left = 0

        tlbBarraGenerica.Anchor = AnchorStyles.Left Or AnchorStyles.Top

    End Sub

    ''' <summary>
    ''' Runs one statement text on an OleDb connection and converts the affected-row count to
    ''' Boolean: any nonzero count, including -1, gives True, and zero rows gives False. The text is
    ''' sent as written.
    ''' </summary>
    Public Overloads Shared Function EjecutaSql(ByVal Conexion As OleDb.OleDbConnection, ByVal InstruccionSQL As String, Optional ByVal Mostrar_Error As Boolean = False) As Boolean

        Dim Resultado As Boolean
        Dim Consulta As OleDb.OleDbCommand
        Dim AbrirConexion As Boolean

        Try

            Resultado = True
            Consulta = New OleDb.OleDbCommand()
            AbrirConexion = False
            ' The connection is opened here only when found closed, and AbrirConexion records
            ' that, so only a connection this call opened is closed again, on success or failure;
            ' a caller's open connection stays open.
            If Conexion.State = ConnectionState.Closed Then
                AbrirConexion = True
                TSOpen(Conexion, 20000)
            End If

            Consulta.Connection = Conexion
            Consulta.CommandText = InstruccionSQL
            Resultado = (Consulta.ExecuteNonQuery)
            If AbrirConexion Then Conexion.Close()

        Catch ex As Exception

            If AbrirConexion Then Conexion.Close()
            Resultado = False
            ' With Mostrar_Error unset, or when EsServicio is true, the error is rethrown as a new
            ' exception holding only the message; only the message box path returns False.
            If Mostrar_Error And Not EsServicio Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
            Else
                Throw New Exception(ex.Message)
            End If

        End Try

        Return Resultado

    End Function

    ''' <summary>
    ''' Same flow as the OleDb routine, but with 2500 passed to TSOpen and every double quote in the
    ''' text turned into a single quote before running, so WHERE Nombre = "Ana" runs as WHERE Nombre
    ''' = 'Ana'; a double quote inside a value is changed too.
    ''' </summary>
    Public Overloads Shared Function EjecutaSql(ByVal Conexion As SqlClient.SqlConnection, ByVal InstruccionSQL As String, Optional ByVal Mostrar_Error As Boolean = False) As Boolean

        Dim Resultado As Boolean
        Dim Consulta As SqlClient.SqlCommand
        Dim AbrirConexion As Boolean

        Try

            Resultado = True
            Consulta = New SqlClient.SqlCommand()
            AbrirConexion = False

            If Conexion.State = ConnectionState.Closed Then
                AbrirConexion = True
                TSOpen(Conexion, 2500)
            End If

            Consulta.Connection = Conexion
            Consulta.CommandText = InstruccionSQL.Replace("""", "'")
            Resultado = (Consulta.ExecuteNonQuery)

            If AbrirConexion Then Conexion.Close()

        Catch ex As Exception

            If AbrirConexion Then Conexion.Close()
            Resultado = False
            If Mostrar_Error And Not EsServicio Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
            Else
                Throw New Exception(ex.Message)
            End If

        End Try

        Return Resultado

    End Function

    ''' <summary>
    ''' MySQL form of the same routine. ReemplazarComillas, on by default, applies the
    ''' double-to-single quote swap; passing False sends the text exactly as written.
    ''' </summary>
    Public Overloads Shared Function EjecutaSqlMySQL(ByVal Conexion As MySqlClient.MySqlConnection, ByVal InstruccionSQL As String, Optional ByVal Mostrar_Error As Boolean = False, Optional ByVal ReemplazarComillas As Boolean = True) As Boolean

        Dim Resultado As Boolean
        Dim Consulta As MySqlClient.MySqlCommand
        Dim AbrirConexion As Boolean

        Try

            Resultado = True
            Consulta = New MySqlClient.MySqlCommand()
            AbrirConexion = False

            If Conexion.State = ConnectionState.Closed Then
                AbrirConexion = True
                TSOpenMySQL(Conexion)
            End If

            Consulta.Connection = Conexion
            If ReemplazarComillas = True Then
                Consulta.CommandText = InstruccionSQL.Replace("""", "'")
            Else
                Consulta.CommandText = InstruccionSQL
            End If

            Resultado = (Consulta.ExecuteNonQuery)

            If AbrirConexion Then Conexion.Close()

        Catch ex As Exception

            If AbrirConexion Then Conexion.Close()
            Resultado = False
            If Mostrar_Error And Not EsServicio Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
            Else
                Throw New Exception(ex.Message)
            End If

        End Try

        Return Resultado

    End Function

    ''' <summary>
    ''' Wraps a single statement in its own transaction on the given OleDb connection: begin,
    ''' execute, commit, with quotes swapped as in the SqlClient routine. Hay_Transaccion marks that
    ''' BeginTransaction succeeded, so rollback is tried only for a transaction that exists, and a
    ''' rollback failure is swallowed so the original error is the one reported.
    ''' </summary>
    Public Overloads Shared Function EjecutaSqlConTransaccion(ByVal Conexion As OleDb.OleDbConnection, ByVal InstruccionSQL As String, Optional ByVal Mostrar_Error As Boolean = False) As Boolean

        Dim Consulta As New OleDb.OleDbCommand
        Dim Resultado As Boolean
        Dim AbrirConexion As Boolean
        Dim Hay_Transaccion As Boolean

        Try

            Resultado = True
            If Conexion.State = ConnectionState.Closed Then
                TSOpen(Conexion, 20000)
                AbrirConexion = True
            End If

            Consulta.Connection = Conexion
            Consulta.CommandText = InstruccionSQL.Replace("""", "'")
            Consulta.Transaction = Conexion.BeginTransaction()
            Hay_Transaccion = True
            Resultado = (Consulta.ExecuteNonQuery)
            Consulta.Transaction.Commit()

        Catch ex As Exception

            If Hay_Transaccion Then
                Try
                    Consulta.Transaction.Rollback()
                Catch exr As Exception
                End Try
            End If

            Resultado = False
            If Mostrar_Error And Not EsServicio Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
            Else
                ' The rethrown message appends the full SQL text after a line break, which the
                ' plain EjecutaSql routines do not do.
                Throw New Exception(ex.Message & vbCrLf & "SQL: " & InstruccionSQL)
            End If

        Finally
            ' Closing in Finally covers both the commit path and the error path, but only when
            ' this call opened the connection.
            If AbrirConexion Then Conexion.Close()

        End Try

        Return Resultado

    End Function

    ''' <summary>
    ''' SqlClient twin of the transactional string routine, with 2500 passed to TSOpen; errors,
    ''' rollback and closing are handled the same way.
    ''' </summary>
    Public Overloads Shared Function EjecutaSqlConTransaccion(ByVal Conexion As SqlClient.SqlConnection, ByVal InstruccionSQL As String, Optional ByVal Mostrar_Error As Boolean = False) As Boolean

        Dim Consulta As New SqlClient.SqlCommand
        Dim Resultado As Boolean
        Dim AbrirConexion As Boolean
        Dim Hay_Transaccion As Boolean

        Try

            Resultado = True

            If Conexion.State = ConnectionState.Closed Then
                TSOpen(Conexion, 2500)
                AbrirConexion = True
            End If

            Consulta.Connection = Conexion
            Consulta.CommandText = InstruccionSQL.Replace("""", "'")
            Consulta.Transaction = Conexion.BeginTransaction()
            Hay_Transaccion = True
            Resultado = (Consulta.ExecuteNonQuery)
            Consulta.Transaction.Commit()

        Catch ex As Exception

            If Hay_Transaccion Then

                Try
                    Consulta.Transaction.Rollback()
                Catch exr As Exception
                End Try

            End If

            Resultado = False
            If Mostrar_Error And Not EsServicio Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
            Else
                Throw New Exception(ex.Message & vbCrLf & "SQL: " & InstruccionSQL)
            End If

        Finally
            If AbrirConexion Then Conexion.Close()

        End Try

        Return Resultado

    End Function

    ''' <summary>
    ''' Runs a statement inside a transaction the caller owns. The connection is neither opened nor
    ''' closed here, and nothing is committed or rolled back, so the caller must open Conexion,
    ''' begin Transaccion on it, and later commit or roll back. The text is sent unchanged, and an
    ''' error is rethrown with the SQL appended and the original kept as inner exception.
    ''' </summary>
    Public Shared Function EjecutaSqlConTransaccionMySQL(ByVal Conexion As MySqlClient.MySqlConnection, _
                                                     ByVal InstruccionSQL As String, _
                                                     ByVal Transaccion As MySqlClient.MySqlTransaction) As Boolean

        Dim Consulta As New MySqlClient.MySqlCommand
        Dim Resultado As Boolean


        Try

            Resultado = True

            Consulta.Connection = Conexion
            Consulta.CommandText = InstruccionSQL
            Consulta.Transaction = Transaccion
            Resultado = (Consulta.ExecuteNonQuery)

        Catch ex As Exception
            throw New Exception(ex.Message & vbcrlf & "SQL: " & instruccionSQL ,ex)
        End Try

        Return Resultado

    End Function

    ''' <summary>
    ''' Runs a prepared OleDb command, retrying while the error is a lock. Start on an already
    ''' running Stopwatch does nothing, so ElapsedMilliseconds counts from the first attempt across
    ''' all retries. Retries follow at once, with only DoEvents between them, until
    ''' MilisegundosReintentos is exceeded.
    ''' </summary>
    Public Overloads Shared Function EjecutaSql(ByVal Conexion As OleDb.OleDbConnection, _
                                                ByVal Comando As OleDb.OleDbCommand, _
                                                Optional ByVal Mostrar_Error As Boolean = False, _
                                                Optional ByVal MilisegundosReintentos As Integer = 20000) As Boolean

        Dim Resultado As Boolean
        Dim AbrirConexion As Boolean
        Dim Reloj As New Stopwatch()
        AbrirConexion = False
        Try

            Do

                Try
                    Reloj.Start()
                    Resultado = True
                    Comando.Connection = Conexion
                    ' After a failed attempt the connection can stay open, so later passes skip
                    ' TSOpen; AbrirConexion stays True once set, and the Finally closes the
                    ' connection whatever the outcome.
                    If Conexion.State = ConnectionState.Closed Then
                        AbrirConexion = True
                        TSOpen(Conexion, 20000)
                    End If

                    Resultado = (Comando.ExecuteNonQuery)
                    Exit Do

                Catch ee As OleDb.OleDbException
                    ' Only the first error's NativeError decides whether the failure is a lock.
                    ' Once the budget is spent, the message takes the form
                    ' "TS:TiempoSobrepasado|NativeError:<code>|<message>"; before that, control
                    ' falls through to DoEvents and the loop tries again.
                    If clFuncionesGenericas.EsErrorTipoBloqueo(ee.Errors(0).NativeError) Then
                        If Reloj.ElapsedMilliseconds > MilisegundosReintentos Then
                            Throw New Exception("TS:TiempoSobrepasado|NativeError:" & ee.Errors(0).NativeError.ToString() & "|" & ee.Message, ee)
                        End If
                    Else
                        If Mostrar_Error And Not EsServicio Then
                            MsgBox(ee.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                            Resultado = False
                            Exit Do
                        Else
                            ' An exception thrown inside this Catch is not caught by the sibling
                            ' Catch below, because sibling handlers only see errors from the Try
                            ' block, so it leaves the method directly.
                            Throw New Exception(ee.Message & vbCrLf & "COMMANDTEXT: " & Comando.CommandText, ee)
                        End If
                    End If
                    System.Windows.Forms.Application.DoEvents()
                    'NOTA: esta instrucción SIEMPRE que se capturen
                    'Excepciones en un bucle!
                Catch ex As Exception
                    ' This handler sees only errors that are not OleDbException, such as a failure
                    ' inside TSOpen, and those are never retried.
                    Resultado = False
                    If Mostrar_Error And Not EsServicio Then
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                        Exit Do
                    Else
                        Throw New Exception(ex.Message & vbCrLf & "COMMANDTEXT: " & Comando.CommandText)
                    End If

                End Try

            Loop

        Finally

            Try
                Reloj.Stop()
            Catch ex As Exception
            End Try

            Try
                If AbrirConexion Then Conexion.Close()
            Catch ex As Exception
            End Try

        End Try

        Return Resultado

    End Function

    ''' <summary>
    ''' MySQL form of the retrying command runner, with a default budget of 2500 ms. Lock errors
    ''' 1205 and 1213 are picked out by the exception filter. Any other error is rethrown unchanged
    ''' once the budget is passed; before that it is reported or wrapped with the command text at
    ''' once, so only locks are retried.
    ''' </summary>
    Public Overloads Shared Function EjecutaSqlMySQL(ByVal Conexion As MySqlClient.MySqlConnection, _
                                                ByVal Comando As MySqlClient.MySqlCommand, _
                                                Optional ByVal Mostrar_Error As Boolean = False, _
                                                Optional ByVal MilisegundosReintentos As Integer = 2500) As Boolean

        Dim Resultado As Boolean
        Dim AbrirConexion As Boolean
        Dim Reloj As New Stopwatch()
        AbrirConexion = False
        Try

            Do

                Try
                    Reloj.Start()
                    Resultado = True
                    Comando.Connection = Conexion
                    If Conexion.State = ConnectionState.Closed Then
                        AbrirConexion = True
                        TSOpenMySQL(Conexion)
                    End If

                    ' The affected-row count becomes the Boolean result: nonzero gives True and
                    ' zero gives False.
                    Resultado = (Comando.ExecuteNonQuery)
                    Exit Do

                Catch exBloqueo As MySqlClient.MySqlException When exBloqueo.Number = 1205 Or exBloqueo.Number = 1213
                    ' A lock wait time-out (1205) or a deadlock (1213) is retried. Once
                    ' MilisegundosReintentos have passed, it is rethrown as it is.
                    If Reloj.ElapsedMilliseconds > MilisegundosReintentos Then Throw
                    System.Windows.Forms.Application.DoEvents()
                Catch ex As Exception
                    If Reloj.ElapsedMilliseconds > MilisegundosReintentos Then
                        Throw ex
                    End If
                    If Mostrar_Error And Not EsServicio Then
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                        Resultado = False
                        Exit Do
                    Else
                        Throw New Exception(ex.Message & vbCrLf & "COMMANDTEXT: " & Comando.CommandText, ex)
                    End If
                    System.Windows.Forms.Application.DoEvents()
                    'NOTA: esta instrucción SIEMPRE que se capturen
                    'Excepciones en un bucle!
                End Try

            Loop

        Finally

            Try
                Reloj.Stop()
            Catch ex As Exception
            End Try

            Try
                If AbrirConexion Then Conexion.Close()
            Catch ex As Exception
            End Try

        End Try

        Return Resultado

    End Function

    ''' <summary>
    ''' Transactional form of the retrying OleDb runner. Every attempt begins a new transaction on
    ''' the command and commits on success. On any failure that attempt is rolled back before the
    ''' retry decision, so a retried lock leaves no partial work from an earlier attempt; rollback
    ''' errors are ignored.
    ''' </summary>
    Public Overloads Shared Function EjecutaSqlConTransaccion(ByVal Conexion As OleDb.OleDbConnection, _
                                                              ByVal Comando As OleDb.OleDbCommand, _
                                                              Optional ByVal Mostrar_Error As Boolean = False, _
                                                              Optional ByVal MilisegundosReintentos As Integer = 20000) _
                                                              As Boolean

        Dim AbrirConexion As Boolean
        Dim Hay_Transaccion As Boolean
        Dim Resultado As Boolean
        Dim Reloj As New Stopwatch()
        Try

            Do

                Try
                    Reloj.Start()
                    Resultado = True

                    Comando.Connection = Conexion
                    If Conexion.State = ConnectionState.Closed Then
                        AbrirConexion = True
                        TSOpen(Conexion, 20000)
                    End If

                    Comando.Transaction = Conexion.BeginTransaction()
                    Hay_Transaccion = True
                    Resultado = (Comando.ExecuteNonQuery)
                    Comando.Transaction.Commit()
                    Exit Do

                Catch ee As OleDb.OleDbException

                    ' The rollback runs before the lock check, so both a retry and a final throw
                    ' start from an undone transaction.
                    If Hay_Transaccion Then

                        Try
                            Comando.Transaction.Rollback()
                        Catch ex As Exception
                        End Try

                    End If

                    If clFuncionesGenericas.EsErrorTipoBloqueo(ee.Errors(0).NativeError) Then
                        If Reloj.ElapsedMilliseconds > MilisegundosReintentos Then
                            Throw New Exception("TS:TiempoSobrepasado|NativeError:" & ee.Errors(0).NativeError.ToString() & "|" & ee.Message, ee)
                        End If
                    Else
                        If Mostrar_Error And Not EsServicio Then
                            MsgBox(ee.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                            Resultado = False
                            Exit Do
                        Else
                            ' A non-lock error keeps no inner exception and adds only the command
                            ' text after a line break, without the "COMMANDTEXT:" label used by
                            ' the non-transactional runner.
                            Throw New Exception(ee.Message & vbCrLf & Comando.CommandText)
                        End If
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Catch ex2 As Exception
                    If Hay_Transaccion Then

                        Try
                            Comando.Transaction.Rollback()
                        Catch ex As Exception
                        End Try

                    End If

                    Resultado = False
                    If Mostrar_Error And Not EsServicio Then
                        MsgBox(ex2.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                        Exit Do
                    Else
                        Throw New Exception(ex2.Message & vbCrLf & Comando.CommandText)
                    End If

                End Try

            Loop

        Finally
            Try
                Reloj.Stop()
            Catch ex As Exception
            End Try
            Try
                If AbrirConexion Then Conexion.Close()
            Catch ex As Exception
            End Try
        End Try

        Return Resultado

    End Function


    ''' <summary>
    ''' SqlClient form of the transactional retry loop, with a 2500 ms default budget; locks are
    ''' recognised from SqlException.Number rather than through EsErrorTipoBloqueo.
    ''' </summary>
    Public Overloads Shared Function EjecutaSqlConTransaccion(ByVal Conexion As SqlClient.SqlConnection, _
                                                              ByVal Comando As SqlClient.SqlCommand, _
                                                              Optional ByVal Mostrar_Error As Boolean = False, _
                                                              Optional ByVal MiliSegundosReintentos As Integer = 2500) _
                                                              As Boolean

        Dim AbrirConexion As Boolean
        Dim Hay_Transaccion As Boolean
        Dim Resultado As Boolean
        Dim Reloj As New Stopwatch()
        Try

            Do

                Try
                    Reloj.Start()
                    Resultado = True

                    ' The quote swap rewrites CommandText on the caller's command object, so the
                    ' change is still visible after the call. Repeating it on each retry changes
                    ' nothing more, since no double quotes remain.
                    Comando.CommandText = Comando.CommandText.Replace("""", "'")
                    Comando.Connection = Conexion
                    If Conexion.State = ConnectionState.Closed Then
                        AbrirConexion = True
                        TSOpen(Conexion, 2500)
                    End If

                    Comando.Transaction = Conexion.BeginTransaction()
                    Hay_Transaccion = True
                    Resultado = (Comando.ExecuteNonQuery)
                    Comando.Transaction.Commit()
                    Exit Do

                Catch ee As SqlClient.SqlException

                    If Hay_Transaccion Then

                        Try
                            Comando.Transaction.Rollback()
                        Catch ex As Exception
                        End Try

                    End If

                    ' A SQL Server lock comes as error 1205 (deadlock victim) or 1222 (lock
                    ' request time out).
                    If ee.Number = 1205 Or ee.Number = 1222 Then
                        If Reloj.ElapsedMilliseconds > MiliSegundosReintentos Then
                            Throw New Exception("TS:TiempoSobrepasado|NativeError:" & ee.Number.ToString() & "|" & ee.Message, ee)
                        End If
                    Else
                        If Mostrar_Error And Not EsServicio Then
                            MsgBox(ee.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                            Resultado = False
                            Exit Do
                        Else
                            Throw New Exception(ee.Message & vbCrLf & Comando.CommandText)
                        End If
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Catch ex2 As Exception
                    If Hay_Transaccion Then

                        Try
                            Comando.Transaction.Rollback()
                        Catch ex As Exception
                        End Try

                    End If

                    ' Like the SqlException path, a non-SQL error is rolled back first; it is then
                    ' never retried, only reported or rethrown with the command text.
                    Resultado = False
                    If Mostrar_Error And Not EsServicio Then
                        MsgBox(ex2.Message, MsgBoxStyle.Exclamation, "EjecutaSql")
                        Exit Do
                    Else
                        Throw New Exception(ex2.Message & vbCrLf & Comando.CommandText)
                    End If

                End Try

            Loop

        Finally
            Try
                Reloj.Stop()
            Catch ex As Exception
            End Try
            Try
                If AbrirConexion Then Conexion.Close()
            Catch ex As Exception
            End Try
        End Try

        Return Resultado

    End Function


#End Region

End Class
