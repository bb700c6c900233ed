Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports MySql.Data.MySqlClient


Partial Public Class clFuncionesGenericas

#Region "Metodos de trabajo en Conjunto Base de datos-Datatable"

    ''' <summary>
    ''' Inicializa la transaccion y luego actualiza en conjunto la base de datos pasada por parametro, si salta cualquier excepcion realiza un rollback
    ''' </summary>
    ''' <param name="Conexion"></param>
    ''' <param name="Adaptador"></param>
    ''' <param name="Tabla"></param>
    ''' <remarks></remarks>
    Friend Shared Sub TSUpdateConTransaccion(ByVal Conexion As OleDbConnection, ByVal Adaptador As OleDbDataAdapter, ByVal Tabla As DataTable, Optional ByVal MiliSegundosReintentos As Integer = 20000)
        Dim Cerrar As Boolean
        Dim TransaccionActivada As Boolean
        Dim TiempoEspera As New Stopwatch
        Dim Trx As OleDbTransaction = Nothing
        Dim Ex As Exception
        Dim ExCierre As Exception
        Dim ex2 As Exception
        Try
            TiempoEspera.Start()
            While True
                Try
                    If Not (Adaptador.SelectCommand Is Nothing) Then
                        ' Double quotes in each command text become single quotes. This runs
                        ' again on every retry, but it finds nothing after the first pass.
                        Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace(ControlChars.Quote, "'")
                    End If

                    If Not (Adaptador.UpdateCommand Is Nothing) Then
                        Adaptador.UpdateCommand.CommandText = Adaptador.UpdateCommand.CommandText.Replace(ControlChars.Quote, "'")
                    End If

                    If Not (Adaptador.InsertCommand Is Nothing) Then
                        Adaptador.InsertCommand.CommandText = Adaptador.InsertCommand.CommandText.Replace(ControlChars.Quote, "'")
                    End If

                    If Not (Adaptador.DeleteCommand Is Nothing) Then
                        Adaptador.DeleteCommand.CommandText = Adaptador.DeleteCommand.CommandText.Replace(ControlChars.Quote, "'")
                    End If

                    ' Cerrar records that this routine opened the connection. The Finally
                    ' block then closes only connections it opened and leaves a connection the
                    ' caller opened still open.
                    If Conexion.State = ConnectionState.Closed Then
                        Conexion.Open()
                        Cerrar = True
                    End If

                    ' Every command of the adapter must carry the pending transaction. OleDb
                    ' refuses to run a command on a connection with an open transaction unless
                    ' the command is enlisted in it.
                    Trx = Conexion.BeginTransaction
                    TransaccionActivada = True

                    ' SelectCommand must be set. If it is Nothing, the NullReferenceException
                    ' is caught and retried like any other failure until the time limit.
                    Adaptador.SelectCommand.Transaction = Trx
                    If Not IsNothing(Adaptador.UpdateCommand) Then
                        Adaptador.UpdateCommand.Transaction = Trx
                    End If
                    If Not IsNothing(Adaptador.InsertCommand) Then
                        Adaptador.InsertCommand.Transaction = Trx
                    End If
                    If Not IsNothing(Adaptador.DeleteCommand) Then
                        Adaptador.DeleteCommand.Transaction = Trx
                    End If
                    ' Update sends the added, modified and deleted rows of Tabla. The commit
                    ' makes them visible only if all of them succeed, and the rollback in the
                    ' Catch undoes a partial batch.
                    ' Rows are accepted only after the commit, so a retry after a rollback sends
                    ' every change again.
                    Adaptador.AcceptChangesDuringUpdate = False
                    Adaptador.Update(Tabla)
                    Trx.Commit()
                    Tabla.AcceptChanges()
                    Exit While
                Catch Ex
                    If TransaccionActivada Then
                        Trx.Rollback()
                        TransaccionActivada = False
                    End If
                    ' Any exception is retried, not only lock errors. The limit is checked
                    ' only after a failure, so the total time can exceed
                    ' MiliSegundosReintentos by one attempt. With 20000 ms, a failure at 19990
                    ' ms still leads to one more attempt. After the limit, the last exception
                    ' is rethrown.
                    If TiempoEspera.ElapsedMilliseconds > MiliSegundosReintentos Then Throw Ex

                    ' Waits 100 ms between attempts and pumps the Windows message queue so the
                    ' form stays responsive. Form event handlers can therefore run while this
                    ' call is still pending.
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End Try
            End While
        Finally
            Adaptador.AcceptChangesDuringUpdate = True

            ' Close errors are swallowed so they cannot replace the exception coming out of
            ' the retry loop.
            If Cerrar Then
                Try
                    Conexion.Close()
                Catch ExCierre

                End Try
            End If

            Try
                TiempoEspera.Stop()
            Catch ex2
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Actualiza en conjunto la base de datos pasada por parametro, si hay cambios competitivos entre procesos salta ex. 
    ''' Reintenta hasta el tiempo de Timeout y si ya ha sobrepasado el timeout salta la exception.
    ''' </summary>
    ''' <param name="Adaptador"></param>
    ''' <param name="Tabla"></param>
    ''' <remarks></remarks>
    Public Shared Sub TSUpdate(ByVal Adaptador As OleDbDataAdapter, ByVal Tabla As DataTable, Optional ByVal MiliSegundosReintentos As Integer = 20000)
        Dim TiempoEspera As New Stopwatch
        Dim ExBd As OleDbException
        Dim ex2 As Exception
        Try
            TiempoEspera.Start()
            While True
                ' Only OleDbException is caught here. Any other exception propagates on the
                ' first attempt without retry.
                Try
                    If Not (Adaptador.SelectCommand Is Nothing) Then
                        Adaptador.SelectCommand.CommandText = Adaptador.SelectCommand.CommandText.Replace(ControlChars.Quote, "'")
                    End If

                    If Not (Adaptador.UpdateCommand Is Nothing) Then
                        Adaptador.UpdateCommand.CommandText = Adaptador.UpdateCommand.CommandText.Replace(ControlChars.Quote, "'")
                    End If

                    If Not (Adaptador.InsertCommand Is Nothing) Then
                        Adaptador.InsertCommand.CommandText = Adaptador.InsertCommand.CommandText.Replace(ControlChars.Quote, "'")
                    End If

                    If Not (Adaptador.DeleteCommand Is Nothing) Then
                        Adaptador.DeleteCommand.CommandText = Adaptador.DeleteCommand.CommandText.Replace(ControlChars.Quote, "'")
                    End If

                    ' There is no transaction here, so rows written before a failure stay in
                    ' the database.
                    Adaptador.Update(Tabla)
                    Exit While
                Catch ExBd
                    ' Only native errors recognised by EsErrorTipoBloqueo are retried; any
                    ' other OleDbException is wrapped at once. Both messages start with a
                    ' fixed prefix, "TS:TiempoSobrepasado" or "OledDbException", followed by
                    ' "|NativeError:<n>|<message>". The original exception is kept as
                    ' InnerException. Errors(0) assumes the exception carries at least one
                    ' error.
                    If EsErrorTipoBloqueo(ExBd.Errors(0).NativeError) Then
                        If TiempoEspera.ElapsedMilliseconds > MiliSegundosReintentos Then Throw New Exception("TS:TiempoSobrepasado|NativeError:" & ExBd.Errors(0).NativeError.ToString & "|" & ExBd.Message, ExBd)
                    Else
                        Throw New Exception("OledDbException|NativeError:" & ExBd.Errors(0).NativeError.ToString & "|" & ExBd.Message, ExBd)
                    End If

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End Try
            End While
        Finally
            Try
                TiempoEspera.Stop()
            Catch ex2
            End Try
        End Try

    End Sub

#End Region

#Region "Metodos TSOPEN Y TSCLOSE"

    ''' <summary>
    ''' Cuando salta alguna exception, no se trata nada
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <remarks></remarks>
    Public Shared Sub TSOpen(ByVal bd As OleDbConnection, Optional ByVal MiliSegundosReintentos As Integer = 20000)
        Dim TiempoEspera As New Stopwatch
        Dim ExBd As OleDbException
        Dim ex2 As Exception
        Try
            TiempoEspera.Start()
            While True
                Try
                    bd.Open()
                    Exit While
                Catch ExBd
                    ' Same rule as TSUpdate: lock errors are retried for up to
                    ' MiliSegundosReintentos, 20000 ms by default. Any other error is wrapped
                    ' and thrown at once.
                    If EsErrorTipoBloqueo(ExBd.Errors(0).NativeError) Then
                        If TiempoEspera.ElapsedMilliseconds > MiliSegundosReintentos Then Throw New Exception("TS:TiempoSobrepasado|NativeError:" & ExBd.Errors(0).NativeError.ToString & "|" & ExBd.Message, ExBd)
                    Else
                        Throw New Exception("OledDbException|NativeError:" & ExBd.Errors(0).NativeError.ToString & "|" & ExBd.Message, ExBd)
                    End If
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End Try

            End While
        Finally
            Try
                TiempoEspera.Stop()
            Catch ex2
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Cuando salta alguna exception, no se trata nada
    ''' </summary>
    ''' <param name="bd">Conexiones Sql</param>
    ''' <remarks></remarks>
    Public Shared Sub TSOpen(ByVal bd As SqlConnection, Optional ByVal MiliSegundosReintentos As Integer = 2500)
        Dim TiempoEspera As New Stopwatch
        Dim Ex As Exception
        Dim Ex2 As Exception
        Try
            TiempoEspera.Start()
            While True
                Try
                    bd.Open()
                    Exit While
                Catch Ex
                    ' Unlike the OleDb overload, every exception is retried, for 2500 ms by
                    ' default. This includes failures a retry cannot cure, such as opening a
                    ' connection that is already open.
                    If TiempoEspera.ElapsedMilliseconds > MiliSegundosReintentos Then Throw Ex

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End Try
            End While
        Finally
            Try
                TiempoEspera.Stop()
            Catch Ex2
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Realiza la apertura de la conexiona  Mysql de forma normal (por compatibilidad con Ole SQL)
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <remarks></remarks>
    Public Shared Sub TSOpenMySQL(ByVal bd As MySqlConnection)
        ' No retry. This gives MySQL callers the same open and close pattern as the other
        ' providers.
        bd.Open()
    End Sub

    ''' <summary>
    ''' Cuando salta alguna exception, no se trata nada
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <remarks></remarks>
    Public Shared Sub TSClose(ByVal bd As OleDbConnection, Optional ByVal MiliSegundosReintentos As Integer = 2500)
        Dim TiempoEspera As New Stopwatch
        Dim ExBd As OleDbException
        Dim ex2 As Exception
        Try
            TiempoEspera.Start()
            While True
                Try
                    ' Closing a connection that is already closed does nothing, so repeated
                    ' calls are allowed.
                    bd.Close()
                    Exit While
                Catch ExBd
                    If EsErrorTipoBloqueo(ExBd.Errors(0).NativeError) Then
                        If TiempoEspera.ElapsedMilliseconds > MiliSegundosReintentos Then Throw New Exception("TS:TiempoSobrepasado|NativeError:" & ExBd.Errors(0).NativeError.ToString & "|" & ExBd.Message, ExBd)
                    Else
                        Throw New Exception("OledDbException|NativeError:" & ExBd.Errors(0).NativeError.ToString & "|" & ExBd.Message, ExBd)
                    End If
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End Try

            End While

        Finally
            Try
                TiempoEspera.Stop()
            Catch ex2
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Cuando salta alguna exception, no se trata nada
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <remarks></remarks>
    Public Shared Sub TSClose(ByVal bd As SqlConnection, Optional ByVal MiliSegundosReintentos As Integer = 2500)
        Dim TiempoEspera As New Stopwatch
        Dim Ex As Exception
        Dim Ex2 As Exception
        Try
            TiempoEspera.Start()
            While True
                Try
                    bd.Close()
                    Exit While
                Catch Ex
                    ' Any exception is retried until the limit and then rethrown.
                    If TiempoEspera.ElapsedMilliseconds > MiliSegundosReintentos Then Throw Ex

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End Try

            End While
        Finally
            Try
                TiempoEspera.Stop()
            Catch Ex2
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Cierre de la conexion Mysql de forma normal y corriente, solo encapsula el proceso en un timer para reintentarlo varios intentos
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <remarks></remarks>
    Public Shared Sub TSCloseMYSQL(ByVal bd As MySqlConnection, Optional ByVal MiliSegundosReintentos As Integer = 2500)
        Dim TiempoEspera As New Stopwatch
        Dim Ex As Exception
        Dim Ex2 As Exception
        Try
            TiempoEspera.Start()
            While True
                Try
                    bd.Close()
                    Exit While
                Catch Ex
                    If TiempoEspera.ElapsedMilliseconds > MiliSegundosReintentos Then Throw Ex

                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                End Try

            End While
        Finally
            Try
                TiempoEspera.Stop()
            Catch Ex2
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' NativeError codes that the OleDb routines treat as transient locking conflicts worth
    ''' retrying. Every other code makes them fail at once.
    ''' </summary>
    Private Shared Function EsErrorTipoBloqueo(ByVal NumeroError As Integer) As Boolean
        Return (
                NumeroError = -72156238 Or
                NumeroError = -67503111 Or
                NumeroError = -544083682 Or
                NumeroError = -69338147 Or
                NumeroError = -536544438 Or
                NumeroError = -544083682 Or
                NumeroError = -249630434
                )
    End Function

#End Region

#Region "Metodos de tratamiento de Matrices"

    ''' <summary>
    ''' Realiza el añadido por referencia a la matriz del nuevo elemento
    ''' </summary>
    ''' <param name="Matriz">Matriz String </param>
    ''' <param name="NuevoElemento">Elemento a añadir al final de la matriz</param>
    ''' <remarks></remarks>
    Public Shared Sub AñadeStringACola(ByRef Matriz As String(), ByVal NuevoElemento As String)
        If IsNothing(Matriz) Then
            ReDim Matriz(0)
            Matriz(0) = NuevoElemento
        Else
            ' ReDim takes the upper bound, so passing the old Length grows the array by
            ' exactly one slot. Each call copies the whole array. A Nothing array becomes a
            ' one-element array.
            ReDim Preserve Matriz(Matriz.Length)
            Matriz(Matriz.Length - 1) = NuevoElemento
        End If
    End Sub

#End Region

#Region "Metodos de Conversion de/a fecha-String"

    ''' <summary>
    ''' Realiza la conversion de DateTime a String
    ''' </summary>
    ''' <param name="Fecha">DateTime a convertir</param>
    ''' <returns>Retorna si se ha realizado la conversion de DateTime a String</returns>
    ''' <remarks>Cuando sea año, mes dia el formato de conversion es AAAA_MM_DD_HH_MM_SS</remarks>
    Public Shared Function FechaHoraAString(ByVal Fecha As Date) As String
        ' Fields are fixed width, so for four-digit years these strings sort in time order.
        ' Hour 7 and minute 5 give "_07_05". Milliseconds and DateTimeKind are dropped.
        ' StringAFechaHora reads this format back.
        Return Fecha.Year & "_" & Fecha.Month.ToString.PadLeft(2, "0"c) & "_" & Fecha.Day.ToString.PadLeft(2, "0"c) & "_" & Fecha.Hour.ToString.PadLeft(2, "0"c) & "_" & Fecha.Minute.ToString.PadLeft(2, "0"c) & "_" & Fecha.Second.ToString.PadLeft(2, "0"c)
    End Function

    ''' <summary>
    ''' Realiza la conversion de string a Datetime
    ''' </summary>
    ''' <param name="Fecha">String a convertir</param>
    ''' <returns>Retorna el datetime</returns>
    ''' <remarks></remarks>
    Public Shared Function StringAFechaHora(ByVal Fecha As String) As DateTime
        ' Needs at least six underscore-separated integer parts in the order year, month, day,
        ' hour, minute, second. Extra parts are ignored. Fewer parts throw
        ' IndexOutOfRangeException, and out-of-range values throw ArgumentOutOfRangeException.
        ' The result has DateTimeKind.Unspecified.
        Dim Fechas() As String = Fecha.Split("_"c)
        Dim Nueva As DateTime = New DateTime(CInt(Fechas(0)), CInt(Fechas(1)), CInt(Fechas(2)), CInt(Fechas(3)), CInt(Fechas(4)), CInt(Fechas(5)))
        Return Nueva
    End Function

#End Region

#Region "Conversiones de Tipos"

    ''' <summary>
    ''' Convierte un string en stream
    ''' </summary>
    ''' <param name="str">CAdena String</param>
    ''' <returns>StrImg en stream</returns>
    ''' <remarks></remarks>
    Public Shared Function StringToStream(ByVal str As String) As IO.Stream

        ' Encoding.Default is the system ANSI code page, so characters outside it are
        ' replaced. The stream starts at position 0.
        Return New IO.MemoryStream(System.Text.Encoding.Default.GetBytes(str))

    End Function
#End Region

#Region "Versiones Sistema Operativo"

    ''' <summary>
    ''' Obtiene el número de versión del SO que está utilizando el usuario, en formato String
    ''' </summary>
    Public Shared Function GetWinVersion() As String


        Dim OS As OperatingSystem

        OS = Environment.OSVersion

        With OS
            Select Case .Platform
                Case PlatformID.Win32Windows
                    Select Case .Version.Minor
                        Case 0
                            Return "Windows 95"
                        Case 10
                            If .Version.Revision.ToString = "2222A" Then
                                Return "Windows 98 SE"
                            Else
                                Return "Windows 98"
                            End If
                        Case 90
                            Return "Windows ME"
                        Case Else
                            Return "Desconocido"
                    End Select
                Case PlatformID.Win32NT
                    ' Major version 5 with a non-zero minor is reported as Windows XP. 6.0 is
                    ' reported as Windows Vista, and anything newer as "Superior".
                    Select Case .Version.Major
                        Case 3
                            Return "Windows NT 3.51"
                        Case 4
                            Return "Windows NT 4.0"
                        Case 5
                            If .Version.Minor = 0 Then
                                Return "Windows 2000"
                            Else
                                Return "Windows XP"
                            End If
                        Case 6
                            If .Version.Minor = 0 Then
                                Return "Windows Vista"
                            Else
                                Return "Superior"
                            End If
                        Case Else
                            Return "Superior"
                    End Select
                Case Else
                    Return "S.O desconocido"
            End Select
        End With

    End Function

#End Region

#Region "Codificacion de Caracteres"

    Public Shared Function StringToHex(ByVal text As String) As String
        'convert to hexa string
        Dim hex As String = ""
        For i As Integer = 0 To text.Length - 1
            ' Each character gives its ANSI code as two uppercase hex digits: code 65 gives
            ' "41", code 9 gives "09", so HexToString can read it back in pairs.
            hex += Asc(text.Substring(i, 1)).ToString("x2").ToUpper
        Next

        Return hex
    End Function

    Public Shared Function HexToString(ByVal hex As String) As String
        Dim text As New System.Text.StringBuilder(hex.Length \ 2)

        ' Reads two hex digits at a time and ignores an odd trailing digit, so "414" gives the
        ' same result as "41". Chr maps codes 128 to 255 through the current ANSI code page.
        For i As Integer = 0 To hex.Length - 2 Step 2
            text.Append(Chr(Convert.ToByte(hex.Substring(i, 2), 16)))
        Next

        Return text.ToString
    End Function

    Public Shared Function EnumToArrayString(ByVal tipo As Type) As String()
        ' Only the public static fields are the enum's members; the instance field value__
        ' holds the value.
        Dim fields() As System.Reflection.FieldInfo = tipo.GetFields(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Static)
        Dim lista As New ArrayList

        For Each Field As System.Reflection.FieldInfo In fields
            lista.Add(Field.Name)
        Next
        Return CType(lista.ToArray(GetType(String)), String())
    End Function
#End Region

#Region "Librerias Codificadoras Caracteres"

    ''' <summary>
    ''' Convierte el contenido de un fichero de un juego de caracteres a otro (WINDOWS, ROMAN8, ROMAN8SA)
    ''' </summary>
    ''' <param name="jcOrigen">Juego de caracteres origen</param>
    ''' <param name="jcDestino">Juego de caracteres destino</param>
    ''' <param name="Fichero_Origen">Fichero a convertir</param>
    ''' <param name="Fichero_Destino">Fichero resultado, si no se indica se sobrescribe el de origen</param>
    ''' <remarks></remarks>
    Public Shared Sub CharConverter(ByVal jcOrigen As String, ByVal jcDestino As String, ByVal Fichero_Origen As String, Optional ByVal Fichero_Destino As String = "")
        Dim Texto() As Char
        Dim Destino() As Char
        Dim Origen() As Char
        Dim FicheroEntrada, FicheroSalida, i, Posicion As Integer
        Dim Cadena As String
        Dim Longitud As Long
        Dim FicheroTemporal As String
        Dim Ex As Exception
        Try
            ' The temporary file sits next to the source with ".tmp" appended. An existing
            ' file of that name is overwritten.
            FicheroTemporal = Fichero_Origen & ".tmp"
            Longitud = FileLen(Fichero_Origen)

            Select Case jcOrigen.ToUpper
                Case "WINDOWS"
                    Origen = WINDOWS
                Case "ROMAN8"
                    Origen = ROMAN8
                Case "ROMAN8SA"
                    Origen = ROMAN8SA
                Case Else
                    Throw New Exception("Juego de caracteres origen erróneo.")
            End Select

            Select Case jcDestino.ToUpper
                Case "WINDOWS"
                    Destino = WINDOWS
                Case "ROMAN8"
                    Destino = ROMAN8
                Case "ROMAN8SA"
                    Destino = ROMAN8SA
                Case Else
                    Throw New Exception("Juego de caracteres destino erróneo.")
            End Select

            FicheroEntrada = FreeFile()
            FicheroSalida = FicheroEntrada + 1
            FileOpen(FicheroEntrada, Fichero_Origen, OpenMode.Input, OpenAccess.Read)
            FileOpen(FicheroSalida, FicheroTemporal, OpenMode.Output, OpenAccess.Write)

            Cadena = InputString(FicheroEntrada, CInt(Longitud))
            Texto = CType(Cadena, Char())

            ' Matches are searched in the unmodified Cadena and written into Texto, so
            ' mappings never chain. If one entry maps A to B and another maps B to C, an
            ' original A ends as B, not C. WINDOWS, ROMAN8 and ROMAN8SA are read as parallel
            ' tables over their first NumChar entries: entry i of the source table becomes
            ' entry i of the target table.
            For i = 0 To NumChar - 1
                Posicion = 0
                Do
                    Posicion = InStr(Posicion + 1, Cadena, CStr(Origen(i)))
                    If Posicion > 0 Then Texto(Posicion - 1) = Destino(i)
                Loop Until Posicion = 0
            Next

            Cadena = New String(Texto)
            ' Print writes the text without appending a line terminator.
            Print(FicheroSalida, Cadena)
            ' Both files must be closed before the copy so the temporary file is complete and
            ' not locked.
            FileClose(FicheroEntrada, FicheroSalida)

            ' With no Fichero_Destino, the source file is overwritten.
            If Fichero_Destino = "" Then
                IO.File.Copy(FicheroTemporal, Fichero_Origen, True)
            Else
                IO.File.Copy(FicheroTemporal, Fichero_Destino, True)
            End If
            IO.File.Delete(FicheroTemporal)
        Catch Ex
            ' Callers receive a plain Exception carrying only the message.
            If FicheroEntrada > 0 Then FileClose(FicheroEntrada, FicheroSalida)
            Throw New Exception(Ex.Message)
        End Try
    End Sub

#End Region

    Public Shared Function EliminaElementoMatrizStrings(ByVal MatrizStrings() As String, ByVal ElementoAEliminar As Integer) As String()
        ' The index is zero-based and must lie within the array. The result has one slot
        ' fewer, so an out-of-range index makes the last copy fail. {"a","b","c"} with index 1
        ' gives {"a","c"}, and a one-element array gives an empty array.
        Dim MatrizNueva(MatrizStrings.Length - 2) As String
        Dim Contador As Integer
        For i = 0 To MatrizStrings.Length - 1
            If i <> ElementoAEliminar Then
                MatrizNueva(Contador) = MatrizStrings(i)
                Contador += 1
            End If
        Next
        Return MatrizNueva

    End Function

    Public Shared Function ObtieneNumeroFicheros(ByVal Directory As String) As Integer
        Dim NumeroFicheros As Integer
        ' Counts files through all subfolders, recursively; folders themselves are not
        ' counted. Any folder that cannot be read throws and aborts the whole count.
        NumeroFicheros = IO.Directory.GetFiles(Directory).Length
        Dim Directorios As String()
        Directorios = IO.Directory.GetDirectories(Directory)
        For i = 0 To Directorios.Length - 1
            NumeroFicheros = ObtieneNumeroFicheros(Directorios(i)) + NumeroFicheros
        Next
        Return NumeroFicheros
    End Function


#Region "Funciones para entender y gestionar diferentes conexiones/recordset"

    Public Shared Function NuevoAdaptador(ByVal CadenaSQL As String, ByVal Conexion As Data.Common.DbConnection) As Data.Common.DbDataAdapter
        ' Compares exact types, so subclasses and SqlConnection are rejected with "Tipo no
        ' soportado.".
        If Conexion.GetType = GetType(OleDbConnection) Then
            Return New OleDbDataAdapter(CadenaSQL, CType(Conexion, OleDbConnection))

        ElseIf Conexion.GetType = GetType(MySqlConnection) Then
            Return New MySqlDataAdapter(CadenaSQL, CType(Conexion, MySqlConnection))
        Else
            Throw New Exception("Tipo no soportado.")

        End If
    End Function

    ''' <summary>
    ''' Añade un builder que permite regenerar los comandos insert en la propia base de datos. Tambien gestiona la funcionalidad de CampoAutoNumericoTrapasado, solo funciona para Mysql.
    ''' </summary>
    ''' <param name="Adaptador"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NuevoCommandBuilder(ByVal Adaptador As Data.Common.DbDataAdapter, ByVal CampoAutonumericoTraspasado As String) As Data.Common.DbCommandBuilder

        ' Same exact type test. For OleDb, CampoAutonumericoTraspasado is ignored.
        If Adaptador.GetType = GetType(OleDbDataAdapter) Then
            Return New OleDbCommandBuilder(CType(Adaptador, OleDbDataAdapter))

        ElseIf Adaptador.GetType = GetType(MySqlDataAdapter) Then
            Dim builder As MySqlCommandBuilder = New MySqlCommandBuilder(CType(Adaptador, MySqlDataAdapter))
            If CampoAutonumericoTraspasado <> "" Then
                ' Get the Insert command that DataAdapter autogenerated.
                Dim NuevoInsert As New MySqlCommand
                NuevoInsert = builder.GetInsertCommand.Clone

                With NuevoInsert
                    .CommandText &= ";SELECT last_insert_id() as " & CampoAutonumericoTraspasado
                End With

                ' FirstReturnedRecord copies the value returned by the appended SELECT into
                ' the column of the same name in the inserted DataRow. This puts the new
                ' auto-increment key into the DataTable without reading the row again.
                ' CampoAutonumericoTraspasado must therefore match a column of the table. It
                ' is concatenated into the SQL text unquoted.
                NuevoInsert.UpdatedRowSource = UpdateRowSource.FirstReturnedRecord

                ' Set DataAdapter's InsertCommand to the command you've obtained.
                Adaptador.InsertCommand = NuevoInsert
            End If
            Return builder
        Else
            Throw New Exception("Tipo no soportado.")

        End If
    End Function

#End Region


End Class
