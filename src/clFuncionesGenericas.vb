Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports MySql.Data.MySqlClient

Partial Public Class clFuncionesGenericas
    ''' <summary>
    ''' Shared switch for every error handler in this class: when True (the default) failures are
    ''' rethrown as exceptions, and when False the same handlers show a MsgBox instead so a desktop
    ''' user sees the error.
    ''' </summary>
    Public Shared EsServicio As Boolean = True
    Private Shared pbProgreso As System.Windows.Forms.ProgressBar
    Private Shared WINDOWS() As Char = "ñÑºªçÇáéíóúÁÉÍÓÚàèìòùÀÈÌÒÙâêîôûÂÊÎÔÛäëïöüÄËÏÖÜ".ToCharArray
    Private Shared ROMAN8() As Char = ("·¶úùµ´ÄÅÕÆÇàÜåçíÈÉÙÊË¡£æè" & ChrW(173) & "ÀÁÑÂÃ¢¤¦ß®ÌÍÝÎÏØ¥§ÚÛ").ToCharArray
    Private Shared ROMAN8SA() As Char = ("·¶úùµ´aeiouAEIOUÈÉÙÊË¡£æè" & ChrW(173) & "ÀÁÑÂÃ¢¤¦ß®ÌÍÝÎÏØ¥§ÚÛ").ToCharArray
    ''' <summary>
    ''' NumChar is set once, from the length of WINDOWS, when the shared fields initialise.
    ''' </summary>
    Private Shared NumChar As Integer = WINDOWS.Length

    ''' <summary>
    ''' Makes the debugger step over this method. The method reads one value from a pipe-separated
    ''' "key:value|key:value" string. The key match ignores case, the first matching key wins, and
    ''' "" comes back when the key is absent. Example: sValortag "A:1|B:22", sToken "b": the text is
    ''' wrapped to "|A:1|B:22|", "|B:" is found at position 5, the value starts at 5+1+2=8, and
    ''' reading up to the next pipe gives "22".
    ''' </summary>
    <DebuggerStepThrough()>
    Public Shared Function Ttag(ByVal sValortag As String, ByVal sToken As String) As String
        Dim sValor As String

        sValor = ""
        Try
            ' Pipes are added at both ends so that the first key and the last value have the same
            ' delimiters as the others, and "|" & token & ":" cannot match the tail of a longer
            ' key such as "XB:".
            sValortag = "|" & sValortag & "|"
            If InStr(1, "|" & sValortag & "|", "|" & sToken & ":", CompareMethod.Text) > 0 Then
                ' The start is the match position plus the token length plus 2, which skips the
                ' leading pipe and the colon. The length is the position of the next pipe in the
                ' remaining text minus 1. An empty value, as in "B:|", gives length 0 and so "".
                sValor = Mid(sValortag, InStr(1, sValortag, "|" & sToken & ":", CompareMethod.Text) + Len(sToken) + 2, InStr(1, Mid(sValortag, InStr(1, sValortag, "|" & sToken & ":", CompareMethod.Text) + Len(sToken) + 2), "|") - 1)
            End If
        Catch ex As Exception
            ' In service mode the error is rethrown with the original exception as the inner one;
            ' otherwise a message is shown and "" is returned.
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "ttag")
            End If
        End Try
        Ttag = sValor
    End Function

    ''' <summary>
    ''' Same lookup as the two-argument Ttag, but with the key/value separator given by the caller.
    ''' The start offset still adds 2 for the leading pipe and one separator character, so "B=22"
    ''' with "=" gives "22".
    ''' </summary>
    Public Shared Function Ttag(ByVal sValortag As String, ByVal sToken As String, ByVal SeparadorVariableValor As String) As String
        Dim sValor As String

        sValor = ""
        Try
            sValortag = "|" & sValortag & "|"
            If InStr(1, "|" & sValortag & "|", "|" & sToken & SeparadorVariableValor, CompareMethod.Text) > 0 Then
                sValor = Mid(sValortag, InStr(1, sValortag, "|" & sToken & SeparadorVariableValor, CompareMethod.Text) + Len(sToken) + 2, InStr(1, Mid(sValortag, InStr(1, sValortag, "|" & sToken & SeparadorVariableValor, CompareMethod.Text) + Len(sToken) + 2), "|") - 1)
            End If
        Catch ex As Exception
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "ttag")
            End If
        End Try
        Ttag = sValor
    End Function

    ''' <summary>
    ''' Counts how many single characters of the trimmed Cadena_Origen equal caracter. Each
    ''' comparison is one character long, so a caracter of two or more characters never matches and
    ''' the result is 0. Example: "a,b,,c" with "," gives 3.
    ''' </summary>
    Public Shared Function Numero_Caracteres(ByVal Cadena_Origen As String, ByVal caracter As String) As Integer
        Dim Ocurrencias As Integer
        Dim cont As Integer
        Try
            Ocurrencias = 0
            ' Trim runs first, so leading and trailing spaces are never counted. A Nothing input
            ' trims to "" and the loop does not run, giving 0.
            For cont = 1 To Len(Trim(Cadena_Origen))
                If Mid(Trim(Cadena_Origen), cont, 1) = caracter Then
                    Ocurrencias = Ocurrencias + 1
                End If
            Next cont
            Numero_Caracteres = Ocurrencias
        Catch ex As Exception
            ' The result is set to 0 and the message box is shown in every case; the exception is
            ' rethrown afterwards only when EsServicio is True.
            Numero_Caracteres = 0
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Numero_Caracteres")
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Chooses the provider-specific overload from the connection's runtime type and passes every
    ''' argument through unchanged. Each overload returns the first row of the SELECT, or Nothing
    ''' when there is none.
    ''' </summary>
    Public Shared Function Lee_Registro(ByVal conexion As System.Data.Common.DbConnection, ByVal Clausula_FROM As String, ByVal Clausula_WHERE As String,
                                        Optional ByVal sCampoAIncrementar As String = "", Optional ByVal iIncremento As Integer = 0,
                                        Optional ByVal bGuardar As Boolean = False,
                                        Optional ByVal bSinMensajesError As Boolean = True,
                                        Optional ByVal Transaccion As System.Data.Common.DbTransaction = Nothing,
                                        Optional ByVal Parametros As Dictionary(Of String, Object) = Nothing) As DataRow

        ' The comparison is on the exact runtime type, so a subclass of one of these connection
        ' types falls through to "Tipo no soportado". A Transaccion of a different provider makes
        ' the CType fail; Nothing converts without error.
        If conexion.GetType Is GetType(System.Data.OleDb.OleDbConnection) Then
            Return Lee_Registro(CType(conexion, System.Data.OleDb.OleDbConnection), Clausula_FROM, Clausula_WHERE, sCampoAIncrementar, iIncremento, bGuardar, bSinMensajesError, CType(Transaccion, System.Data.OleDb.OleDbTransaction), Parametros)
        ElseIf conexion.GetType Is GetType(MySql.Data.MySqlClient.MySqlConnection) Then
            Return LeeRegistroMySQL(CType(conexion, MySql.Data.MySqlClient.MySqlConnection), Clausula_FROM, Clausula_WHERE, sCampoAIncrementar, iIncremento, bGuardar, bSinMensajesError, CType(Transaccion, MySql.Data.MySqlClient.MySqlTransaction), Parametros)
        ElseIf conexion.GetType Is GetType(System.Data.SqlClient.SqlConnection) Then
            Return Lee_Registro(CType(conexion, System.Data.SqlClient.SqlConnection), Clausula_FROM, Clausula_WHERE, sCampoAIncrementar, iIncremento, bGuardar, bSinMensajesError, CType(Transaccion, System.Data.SqlClient.SqlTransaction), Parametros)
        Else
            Throw New Exception("Tipo no soportado")
        End If

    End Function

    ''' <summary>
    ''' OleDb version. It builds "SELECT * FROM ... [WHERE ...]", fills a new DataSet, and returns
    ''' only row 0. It can optionally add iIncremento to one field of that row and write the change
    ''' back through the same adapter. The returned DataRow stays attached to the DataSet created
    ''' here.
    ''' </summary>
    Public Shared Function Lee_Registro(ByVal Conexion As System.Data.OleDb.OleDbConnection, ByVal Clausula_FROM As String, ByVal Clausula_WHERE As String,
                                        Optional ByVal sCampoAIncrementar As String = "", Optional ByVal iIncremento As Integer = 0,
                                        Optional ByVal bGuardar As Boolean = False,
                                        Optional ByVal bSinMensajesError As Boolean = True,
                                        Optional ByVal Transaccion As System.Data.OleDb.OleDbTransaction = Nothing,
                                        Optional ByVal Parametros As Dictionary(Of String, Object) = Nothing) As DataRow
        Dim ad As OleDb.OleDbDataAdapter
        Dim Ds As DataSet
        Dim Sql As String
        Dim Reg As DataRow

        Lee_Registro = Nothing
        Try
            Ds = New DataSet
            ' A WHERE clause that is empty or only spaces is left out, so the query selects the
            ' whole table and row 0 is whatever the source returns first.
            If Trim(Clausula_WHERE) <> "" Then
                Sql = "SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";"
            Else
                Sql = "SELECT * FROM " & Clausula_FROM & ";"
            End If
            ' With the SQLOLEDB provider every double quote in the built statement becomes a
            ' single quote. This lets callers write string literals as "text" for both
            ' Access-style and SQL Server back ends.
            If Conexion.Provider = "SQLOLEDB" Then
                Sql = Sql.Replace(Chr(34), Chr(39))
            End If
            ad = New OleDb.OleDbDataAdapter(Sql, Conexion)
            ' Parameters are attached before the fill so that names in Clausula_WHERE resolve.
            ' OleDb binds parameters by position, so the dictionary's entries must be in the order
            ' their placeholders appear.
            AnadeParametros(ad.SelectCommand, Parametros)
            ' The select must be enlisted in the caller's open transaction when one exists, or the
            ' provider rejects the command.
            If Not Transaccion Is Nothing Then
                ad.SelectCommand.Transaction = Transaccion
            End If
            ' The DataSet is filled through the shared TSFill helper with table name "TABLA" and
            ' 20000. The code below reads Tables(0), so it relies on this fill having created that
            ' table.
            TSFill(ad, Ds, "TABLA", 20000)
            ' No matching row returns Nothing, the same value the MsgBox path returns on error, so
            ' a caller in that mode cannot tell the two apart.
            If Ds.Tables(0).Rows.Count = 0 Then
                Lee_Registro = Nothing
            Else
                ' The increment is applied only when a field name is given. An unknown field name
                ' raises an exception from Item and goes to the error handler.
                If sCampoAIncrementar <> "" Then
                    ' A DBNull counter is treated as 0 before the addition, so a new counter with
                    ' iIncremento 1 becomes 1.
                    If IsDBNull(Ds.Tables(0).Rows(0).Item(sCampoAIncrementar)) Then
                        Ds.Tables(0).Rows(0).Item(sCampoAIncrementar) = 0
                    End If
                    Reg = Ds.Tables(0).Rows(0)
                    ' Example: a stored value of 41 with iIncremento 1 leaves 42 in the row and
                    ' marks the row Modified. Without bGuardar the 42 exists only in memory.
                    Reg.Item(sCampoAIncrementar) = Reg.Item(sCampoAIncrementar) + iIncremento
                End If
                ' The row is returned before any save, so a failure in the save below still lands
                ' in the catch. The MsgBox path keeps this already-assigned row as the result.
                Lee_Registro = Ds.Tables(0).Rows(0)

                If bGuardar Then
                    Dim cb As OleDb.OleDbCommandBuilder
                    ' Constructing the command builder attaches it to the adapter, which then
                    ' generates the UPDATE that TSUpdate needs; the variable itself is not used
                    ' again. The generated UPDATE depends on the SELECT exposing a key for the
                    ' table.
                    cb = New OleDb.OleDbCommandBuilder(ad)
                    TSUpdate(ad, Ds, "TABLA", 20000)
                End If

            End If

        Catch ex As Exception
            ' bSinMensajesError defaults to True, so by default errors are rethrown. The new
            ' message adds the FROM and WHERE clauses, whether a transaction was used, and the
            ' connection string; the original exception is kept as the inner one.
            If bSinMensajesError Or EsServicio Then
                Throw New Exception(ex.Message & vbCrLf & "FROM: " & Clausula_FROM & " WHERE: " & Clausula_WHERE & "(Transaccion=" & (Transaccion IsNot Nothing).ToString & " Connectionstring=" & Conexion.ConnectionString & ")", ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
            End If
        End Try
    End Function

    '''''''''''''''''SQL SERVER''''''''''''''''''''''''''''''''''''''
    Public Shared Function Lee_Registro(ByVal Conexion As System.Data.SqlClient.SqlConnection, ByVal Clausula_FROM As String, ByVal Clausula_WHERE As String,
                                        Optional ByVal sCampoAIncrementar As String = "", Optional ByVal iIncremento As Integer = 0,
                                        Optional ByVal bGuardar As Boolean = False,
                                        Optional ByVal bSinMensajesError As Boolean = True,
                                        Optional ByVal Transaccion As System.Data.SqlClient.SqlTransaction = Nothing,
                                        Optional ByVal Parametros As Dictionary(Of String, Object) = Nothing) As DataRow
        Dim ad As SqlDataAdapter
        Dim Ds As DataSet
        Dim Reg As DataRow

        Lee_Registro = Nothing
        Try
            Ds = New DataSet
            If Trim(Clausula_WHERE) <> "" Then
                ad = New SqlDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";", Conexion)
            Else
                ad = New SqlDataAdapter("SELECT * FROM " & Clausula_FROM & ";", Conexion)
            End If
            AnadeParametros(ad.SelectCommand, Parametros)
            If Not IsNothing(Transaccion) Then
                ad.SelectCommand.Transaction = Transaccion
            End If
            ' Same steps as the OleDb version, without the quote replacement. The fill passes 2500
            ' and the update below passes 20000 to the shared helpers.
            TSFill(ad, Ds, "TABLA", 2500)
            If Ds.Tables(0).Rows.Count = 0 Then
                Lee_Registro = Nothing
            Else
                If sCampoAIncrementar <> "" Then
                    If IsDBNull(Ds.Tables(0).Rows(0).Item(sCampoAIncrementar)) Then
                        Ds.Tables(0).Rows(0).Item(sCampoAIncrementar) = 0
                    End If
                    Reg = Ds.Tables(0).Rows(0)
                    Reg.Item(sCampoAIncrementar) = Reg.Item(sCampoAIncrementar) + iIncremento
                End If
                Lee_Registro = Ds.Tables(0).Rows(0)

                If bGuardar Then
                    Dim cb As SqlCommandBuilder
                    cb = New SqlCommandBuilder(ad)
                    TSUpdate(ad, Ds, "TABLA", 20000)
                End If

            End If

        Catch ex As Exception
            If bSinMensajesError Or EsServicio Then
                ' The rethrown message adds FROM and WHERE but not the connection string or
                ' transaction state.
                Throw New Exception(ex.Message & vbCrLf & "FROM: " & Clausula_FROM & "WHERE: " & Clausula_WHERE, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
            End If
        End Try
    End Function

    'sqlserver

    ''''''''''''''''''''''''''''' MySQL
    Public Shared Function LeeRegistroMySQL(ByVal Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal Clausula_FROM As String, ByVal Clausula_WHERE As String,
                                         Optional ByVal sCampoAIncrementar As String = "", Optional ByVal iIncremento As Integer = 0,
                                         Optional ByVal bGuardar As Boolean = False,
                                         Optional ByVal bSinMensajesError As Boolean = True,
                                         Optional ByVal Transaccion As MySql.Data.MySqlClient.MySqlTransaction = Nothing,
                                        Optional ByVal Parametros As Dictionary(Of String, Object) = Nothing) As DataRow
        ' MySQL version of Lee_Registro, using the MySQL-specific helpers TSFillMySQL and
        ' TSUpdateMySQL.
        Dim ad As MySql.Data.MySqlClient.MySqlDataAdapter
        Dim Ds As DataSet
        Dim Reg As DataRow

        LeeRegistroMySQL = Nothing
        Try
            Ds = New DataSet
            ' With constraints switched off, the fill does not raise constraint errors for data
            ' the DataSet would otherwise reject.
            Ds.EnforceConstraints = False

            If Trim(Clausula_WHERE) <> "" Then
                ad = New MySqlDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";", Conexion)
            Else
                ad = New MySqlDataAdapter("SELECT * FROM " & Clausula_FROM & ";", Conexion)
            End If
            AnadeParametros(ad.SelectCommand, Parametros)
            If Not IsNothing(Transaccion) Then
                ad.SelectCommand.Transaction = Transaccion
            End If
            TSFillMySQL(ad, Ds, "TABLA", 2500)
            If Ds.Tables(0).Rows.Count = 0 Then
                LeeRegistroMySQL = Nothing
            Else
                If sCampoAIncrementar <> "" Then
                    If IsDBNull(Ds.Tables(0).Rows(0).Item(sCampoAIncrementar)) Then
                        Ds.Tables(0).Rows(0).Item(sCampoAIncrementar) = 0
                    End If
                    Reg = Ds.Tables(0).Rows(0)
                    Reg.Item(sCampoAIncrementar) = Reg.Item(sCampoAIncrementar) + iIncremento
                End If
                LeeRegistroMySQL = Ds.Tables(0).Rows(0)

                If bGuardar Then
                    Dim cb As MySqlCommandBuilder
                    cb = New MySqlCommandBuilder(ad)
                    ' The same command-builder attachment as the other providers is required here
                    ' before the update runs.
                    TSUpdateMySQL(ad, Ds, "TABLA", 2500)
                End If

            End If

        Catch ex As Exception
            If bSinMensajesError Or EsServicio Then
                Throw New Exception(ex.Message & vbCrLf & "FROM: " & Clausula_FROM & "WHERE: " & Clausula_WHERE, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gives the command one parameter for each name and value of Parametros (none when it is
    ''' Nothing), so a WHERE clause can take its values as @names.
    ''' </summary>
    Private Shared Sub AnadeParametros(ByVal Comando As System.Data.Common.DbCommand, ByVal Parametros As Dictionary(Of String, Object))
        ' A Nothing dictionary adds no parameters, so callers without @names pass nothing.
        If IsNothing(Parametros) Then Exit Sub
        For Each Parametro As KeyValuePair(Of String, Object) In Parametros
            ' CreateParameter returns the provider's own parameter type for this command, which
            ' lets one routine serve OleDb, SqlClient and MySQL. Keys are used as given, including
            ' any prefix.
            Dim p As System.Data.Common.DbParameter = Comando.CreateParameter()
            p.ParameterName = Parametro.Key
            p.Value = Parametro.Value
            Comando.Parameters.Add(p)
        Next
    End Sub

    '''''''''''''MySQL

    Public Shared Function Lee_Registros(ByVal Conexion As System.Data.OleDb.OleDbConnection, ByVal Clausula_FROM As String, Optional ByVal Clausula_WHERE As String = "", Optional ByVal Clausula_ORDER As String = "", Optional ByVal SinMensajesError As Boolean = True) As DataTable
        ' Returns every matching row as a DataTable, with optional WHERE and ORDER BY clauses.
        ' Unlike Lee_Registro, a query with no matches returns an empty table rather than Nothing.
        ' This overload takes no parameters and no transaction.
        Dim ad As OleDb.OleDbDataAdapter
        Dim Ds As DataSet
        Dim Sql As String

        Lee_Registros = Nothing
        Try
            Ds = New DataSet
            ' The four branches cover each combination of empty and non-empty WHERE and ORDER; a
            ' clause made only of spaces counts as empty.
            If Trim(Clausula_WHERE) = "" Then
                If Trim(Clausula_ORDER) = "" Then
                    Sql = "SELECT * FROM " & Clausula_FROM & ";"
                Else
                    Sql = "SELECT * FROM " & Clausula_FROM & " ORDER BY " & Clausula_ORDER & ";"
                End If
            Else
                If Trim(Clausula_ORDER) = "" Then
                    Sql = "SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";"
                Else
                    Sql = "SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & " ORDER BY " & Clausula_ORDER & ";"
                End If
            End If
            If Conexion.Provider = "SQLOLEDB" Then
                Sql = Sql.Replace(Chr(34), Chr(39))
            End If

            ad = New OleDb.OleDbDataAdapter(Sql, Conexion)
            ' The schema, with SchemaType.Mapped, is loaded into "TABLA" before the data is
            ' filled, so the rows go into a table whose columns already come from the source.
            TSFillSchema(ad, Ds, SchemaType.Mapped, "TABLA", 20000)
            TSFill(ad, Ds, "TABLA", 20000)
            ' The result is the table held by the local DataSet; callers get it detached from any
            ' adapter.
            Lee_Registros = Ds.Tables(0)

        Catch ex As Exception
            ' On the MsgBox path the function returns Nothing, so callers that set
            ' SinMensajesError to False must check for it.
            If SinMensajesError Or EsServicio Then
                Throw New Exception(ex.Message & vbCrLf & "FROM: " & Clausula_FROM & "WHERE: " & Clausula_WHERE & " ORDER: " & Clausula_ORDER, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registros")
            End If
        End Try
    End Function

    '''''''''SQL SERVER

    Public Shared Function Lee_Registros(ByVal Conexion As System.Data.SqlClient.SqlConnection, ByVal Clausula_FROM As String, Optional ByVal Clausula_WHERE As String = "", Optional ByVal Clausula_ORDER As String = "", Optional ByVal SinMensajesError As Boolean = True) As DataTable
        ' SQL Server version of Lee_Registros, with the same branch layout but no quote
        ' replacement; both the schema load and the fill pass 2500.
        Dim ad As SqlDataAdapter
        Dim Ds As DataSet

        Lee_Registros = Nothing
        Try
            Ds = New DataSet
            If Trim(Clausula_WHERE) = "" Then
                If Trim(Clausula_ORDER) = "" Then
                    ad = New SqlDataAdapter("SELECT * FROM " & Clausula_FROM & ";", Conexion)
                Else
                    ad = New SqlDataAdapter("SELECT * FROM " & Clausula_FROM & " ORDER BY " & Clausula_ORDER & ";", Conexion)
                End If
            Else
                If Trim(Clausula_ORDER) = "" Then
                    ad = New SqlDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";", Conexion)
                Else
                    ad = New SqlDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & " ORDER BY " & Clausula_ORDER & ";", Conexion)
                End If
            End If
            ' The schema is loaded first here as well, so the returned table carries the column
            ' information the source supplies.
            TSFillSchema(ad, Ds, SchemaType.Mapped, "TABLA", 2500)
            TSFill(ad, Ds, "TABLA", 2500)
            Lee_Registros = Ds.Tables(0)

        Catch ex As Exception
            If SinMensajesError Or EsServicio Then
                Throw New Exception(ex.Message & vbCrLf & "FROM: " & Clausula_FROM & "WHERE: " & Clausula_WHERE & " ORDER: " & Clausula_ORDER, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registros")
            End If
        End Try
    End Function

    '''''''''''''SQL SERVER

    '''''''''''''MySQL

    Public Shared Function LeeRegistrosMYSQL(ByVal Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal Clausula_FROM As String,
                                             Optional ByVal Clausula_WHERE As String = "",
                                             Optional ByVal Clausula_ORDER As String = "",
                                             Optional ByVal SinMensajesError As Boolean = True) As DataTable
        ' MySQL version of Lee_Registros. The schema goes through the shared TSFillSchema with
        ' 20000, and the data through TSFillMySQL with 2500.
        Dim ad As MySql.Data.MySqlClient.MySqlDataAdapter
        Dim Ds As DataSet

        LeeRegistrosMYSQL = Nothing
        Try
            Ds = New DataSet
            ' Constraints are relaxed before the schema load adds any, so the fill that follows
            ' cannot fail on them.
            Ds.EnforceConstraints = False
            If Trim(Clausula_WHERE) = "" Then
                If Trim(Clausula_ORDER) = "" Then
                    ad = New MySqlDataAdapter("SELECT * FROM " & Clausula_FROM & ";", Conexion)
                Else
                    ad = New MySqlDataAdapter("SELECT * FROM " & Clausula_FROM & " ORDER BY " & Clausula_ORDER & ";", Conexion)
                End If
            Else
                If Trim(Clausula_ORDER) = "" Then
                    ad = New MySqlDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";", Conexion)
                Else
                    ad = New MySqlDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & " ORDER BY " & Clausula_ORDER & ";", Conexion)
                End If
            End If
            ' TSFillSchema takes the MySQL adapter here, the same way it takes the OleDb and
            ' SqlClient adapters.
            TSFillSchema(ad, Ds, SchemaType.Mapped, "TABLA", 20000)
            TSFillMySQL(ad, Ds, "TABLA", 2500)
            LeeRegistrosMYSQL = Ds.Tables(0)

        Catch ex As Exception
            If SinMensajesError Or EsServicio Then
                Throw New Exception(ex.Message & vbCrLf & "FROM: " & Clausula_FROM & "WHERE: " & Clausula_WHERE & " ORDER: " & Clausula_ORDER, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registros")
            End If
        End Try
    End Function

    '''''''''''''MySQL
    Public Shared Function Lee_Registros_SQL(ByVal Conexion As System.Data.OleDb.OleDbConnection, ByVal Clausula_SQL As String, Optional ByVal Sin_Errores As Boolean = True) As DataTable
        ' Runs a full SQL statement supplied by the caller and returns the first result table. The
        ' text goes to the adapter as written, apart from the quote replacement and the
        ' terminating semicolon.
        Dim ad As OleDb.OleDbDataAdapter
        Dim Ds As DataSet

        Lee_Registros_SQL = Nothing
        Try
            Ds = New DataSet
            ' The double-to-single quote replacement happens only for the SQLOLEDB provider, as in
            ' Lee_Registro.
            If Conexion.Provider = "SQLOLEDB" Then
                Clausula_SQL = Clausula_SQL.Replace(Chr(34), Chr(39))
            End If
            ' A semicolon is appended only when the text does not already end with one. The check
            ' does not trim, so "SELECT 1; " also receives one.
            If Not Clausula_SQL.EndsWith(";") Then
                Clausula_SQL &= ";"
            End If
            ad = New OleDb.OleDbDataAdapter(Clausula_SQL, Conexion)
            TSFillSchema(ad, Ds, SchemaType.Mapped, "TABLA", 20000)
            TSFill(ad, Ds, "TABLA", 20000)
            Lee_Registros_SQL = Ds.Tables(0)
        Catch ex As Exception
            If Sin_Errores Or EsServicio Then
                ' The new exception carries the message and the final SQL text, without the
                ' original exception attached as inner.
                Throw New Exception(ex.Message & vbCrLf & "SQL: " & Clausula_SQL)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registros_SQL")
            End If
        End Try
    End Function
    ''' <summary>
    ''' SqlClient version of Lee_Registros_SQL, which runs the caller's statement after the same
    ''' semicolon handling.
    ''' </summary>
    Public Shared Function Lee_Registros_SQL(ByVal Conexion As System.Data.SqlClient.SqlConnection, ByVal Clausula_SQL As String, Optional ByVal Sin_Errores As Boolean = True) As DataTable
        Dim ad As SqlDataAdapter
        Dim Ds As DataSet

        Lee_Registros_SQL = Nothing
        Try
            Ds = New DataSet
            If Not Clausula_SQL.EndsWith(";") Then
                Clausula_SQL &= ";"
            End If
            ' On SqlClient the double-to-single quote replacement is unconditional and runs after
            ' the semicolon is added, so WHERE Nombre = "Ana" is sent as WHERE Nombre = 'Ana'.
            Clausula_SQL = Clausula_SQL.Replace(Chr(34), Chr(39))
            ad = New SqlDataAdapter(Clausula_SQL, Conexion)
            TSFillSchema(ad, Ds, SchemaType.Mapped, "TABLA", 2500)
            TSFill(ad, Ds, "TABLA", 2500)
            Lee_Registros_SQL = Ds.Tables(0)
        Catch ex As Exception
            If Sin_Errores Or EsServicio Then
                Throw New Exception(ex.Message & vbCrLf & "SQL: " & Clausula_SQL)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registros_SQL")
            End If
        End Try
    End Function


End Class
