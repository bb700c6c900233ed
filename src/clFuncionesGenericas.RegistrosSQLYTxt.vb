' Runs SQL queries over OleDb, SqlClient and MySQL connections into DataTables or single DataRows,
' filters and pads values, rounds numbers, and exports tables to fixed-width text files. Each
' query helper builds a new DataSet and fills it through TSFill, TSFillSchema or TSFillMySQL with
' a table name and a number. It then hands back the first table or that table's first row. All
' methods share the EsServicio flag: when it is set, errors are rethrown instead of shown in
' message boxes. The export methods write a header line that lists each column's name, type,
' offset and width, then one fixed-width line per row, close the file, and can then run
' CharConverter on it.
Imports C1.Win.C1TrueDBGrid
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports MySql.Data.MySqlClient

Partial Public Class clFuncionesGenericas

    ''' <summary>
    ''' Returns the whole first table of the result. With the default Sin_Errores = True, or when
    ''' running as a service, any error is rethrown with the SQL text appended. Only when
    ''' Sin_Errores is False outside a service is a message box shown, and then Nothing is returned.
    ''' </summary>
    Public Shared Function LeeRegistrosSQLMySQL(ByVal Conexion As MySqlConnection, _
                                                ByVal Clausula_SQL As String, _
                                                Optional ByVal Sin_Errores As Boolean = True, _
                                                Optional ByVal NombreDataset As String = "DATASET", _
                                                Optional ByVal NombreTabla As String = "TABLA") As DataTable
        Dim DatTabla As DataTable = Nothing
        Dim dap As MySqlDataAdapter
        Dim ds As DataSet

        Try
            ds = New DataSet(NombreDataset)
            ds.EnforceConstraints = False
            ' Makes the statement always end in ";", so "SELECT 1" is sent as "SELECT 1;". A
            ' statement that already ends in ";" is left as it is.
            If Not Clausula_SQL.EndsWith(";") Then
                Clausula_SQL += ";"
            End If
            ' Reemplazo "\"", por "'"; pued entrar con cualquiera de los omentos de los SQL. y al enviar lo unifico.
            Clausula_SQL = Clausula_SQL.Replace("""", "'")
            ' The adapter gets the statement only after the semicolon and quote changes, so the
            ' SQL text reported on error is the changed text.
            dap = New MySqlDataAdapter(Clausula_SQL, Conexion)
            ' traerme el schema
            TSFillSchema(dap, ds, SchemaType.Mapped, NombreTabla, 20000)
            ' traerme los datos
            TSFillMySQL(dap, ds, NombreTabla, 2500)

            ' The DataSet was created empty here, so Tables(0) is the table just filled.
            ' NombreTabla only names it.
            DatTabla = ds.Tables(0)
        Catch ex As Exception
            ' The flag reads the other way from its name: Sin_Errores = True leads to a rethrow,
            ' not to silence. Or evaluates both operands.
            If Sin_Errores Or EsServicio Then
                ' sin errores, dejo el programa continuar solo
                Throw New Exception(ex.Message & vbCrLf & "SQL: " & Clausula_SQL)
            Else
                ' After the message box, DatTabla is still Nothing, so the caller receives
                ' Nothing.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registros_SQL")
            End If
        End Try

        Return DatTabla

    End Function

    ''' <summary>
    ''' A negative Numero rounds to that many decimals: RED(3.14159, -2) = 3.14. A zero or positive
    ''' Numero rounds to a power of ten: RED(1234.5, 2) gives 1234.5 / 100 = 12.345, rounded to 12,
    ''' times 100 = 1200. Math.Round rounds halves to even, so RED(250, 2) gives 2.5 → 2 → 200.
    ''' </summary>
    Public Shared Function RED(ByVal Valor As Double, ByVal Numero As Integer) As Double
        If (Numero < 0) Then
            Return Math.Round(Valor, Math.Abs(Numero))
        Else
            Return Math.Round(Valor / 10 ^ Numero) * 10 ^ Numero
        End If

    End Function

    ''' <summary>
    ''' The filter is set on the table's shared DefaultView and stays there after return. A later
    ''' call replaces it, and anything else bound to DefaultView sees it. CaseSensitive = False also
    ''' stays on the table itself. An invalid filter expression lands in the Catch, which returns
    ''' Nothing outside a service.
    ''' </summary>
    Public Shared Function SeleccionaRegistros(ByVal Tabla As DataTable, ByVal Filtro As String) As DataView

        Try
            Tabla.CaseSensitive = False
            Tabla.DefaultView.RowFilter = Filtro
            Return Tabla.DefaultView

        Catch ex As Exception
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "SeleccionaRegistros")
                Return Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Fits the trimmed Valor to exactly NUMERO characters. With I_D = "I", rellena("I", "42", 5,
    ''' "0") gives "00042". With any other I_D the fill goes on the right, "42000". Longer text is
    ''' cut from the left end: ("D", "ABCDEFG", 3, …) gives "ABC". The ByRef parameters are never
    ''' reassigned. On error outside a service, the result is "".
    ''' </summary>
    Public Shared Function rellena(ByRef I_D As String, ByRef Valor As String, ByRef NUMERO As Integer, ByRef Caracter_Relleno As String) As String
        Dim Retorno As String = ""
        Try
            ' The length test and the cut both use the trimmed text.
            If Len(Trim(Valor)) >= NUMERO Then Return (Mid(Trim(Valor), 1, NUMERO))
            If I_D = "I" Then
                Retorno = (New String(CChar(Caracter_Relleno), NUMERO - Len(Trim(Valor)))) + Trim(Valor)
            Else
                Retorno = Trim(Valor) + (New String(CChar(Caracter_Relleno), NUMERO - Len(Trim(Valor))))
            End If
        Catch ex As Exception
            If EsServicio Then
                Throw New Exception(ex.Message, ex)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rellena")
            End If
        End Try
        Return Retorno
    End Function

    ''' <summary>
    ''' Returns the first row of the result, or Nothing when the query returns no rows.
    ''' </summary>
    Public Shared Function Lee_Registro_SQL(ByVal Conexion As OleDbConnection, ByVal Clausula_SQL As String, Optional ByVal SinErrores As Boolean = True) As DataRow
        Dim DatFila As DataRow = Nothing
        Dim dap As OleDbDataAdapter
        Dim ds As DataSet

        Try
            ds = New DataSet
            ' The provider match is an exact, case-sensitive string comparison. Only that provider
            ' gets double quotes turned into single quotes.
            If Conexion.Provider = "SQLOLEDB" Then
                ' Reemplazo "\"", por "'"; pued entrar con cualquiera de los omentos de los SQL. y al enviar lo unifico.
                Clausula_SQL = Clausula_SQL.Replace("""", "'")
            End If
            dap = New OleDbDataAdapter(Clausula_SQL, Conexion)
            TSFill(dap, ds, "TABLA", 20000)
            If ds.Tables(0).Rows.Count = 0 Then
                DatFila = Nothing
            Else
                ' The returned row still belongs to the DataSet's table. Every other row is
                ' dropped with it.
                DatFila = ds.Tables(0).Rows(0)
            End If
        Catch ex As Exception
            ' A message box appears only when SinErrores is False outside a service. Nothing is
            ' then returned, the same value as for an empty result, so the caller cannot tell the
            ' two apart.
            If Not SinErrores And Not EsServicio Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro_SQL")
            Else
                ' sin errores, dejo el programa continuar solo
                Throw New Exception(ex.Message & vbCrLf & "SQL: " & Clausula_SQL)
            End If
        End Try

        Return DatFila

    End Function

    ''' <summary>
    ''' Works like the OleDb overload but never replaces quotes, and passes 2500 instead of 20000 to
    ''' TSFill.
    ''' </summary>
    Public Shared Function Lee_Registro_SQL(ByVal Conexion As SqlConnection, ByVal Clausula_SQL As String, Optional ByVal SinErrores As Boolean = True) As DataRow
        Dim DatFila As DataRow = Nothing
        Dim dap As SqlDataAdapter
        Dim ds As DataSet

        Try
            ds = New DataSet
            dap = New SqlDataAdapter(Clausula_SQL, Conexion)
            TSFill(dap, ds, "TABLA", 2500)
            If ds.Tables(0).Rows.Count = 0 Then
                DatFila = Nothing
            Else
                DatFila = ds.Tables(0).Rows(0)
            End If
        Catch ex As Exception
            If Not SinErrores And Not EsServicio Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro_SQL")
            Else
                ' sin errores, dejo el programa continuar solo
                Throw New Exception(ex.Message & vbCrLf & "SQL: " & Clausula_SQL)
            End If
        End Try

        Return DatFila

    End Function

    ''' <summary>
    ''' Unlike LeeRegistrosSQLMySQL, this method adds no trailing semicolon, replaces no quotes and
    ''' fills no schema. The row is set only when at least one exists, so an empty result returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function LeeRegistroSQLMySQL(ByVal Conexion As MySqlConnection, ByVal Clausula_SQL As String, Optional ByVal SinErrores As Boolean = True) As DataRow
        Dim DatFila As DataRow = Nothing
        Dim dap As MySqlDataAdapter
        Dim ds As DataSet

        Try
            ds = New DataSet
            dap = New MySqlDataAdapter(Clausula_SQL, Conexion)
            TSFillMySQL(dap, ds, "TABLA", 2500)
            If ds.Tables(0).Rows.Count > 0 Then
                DatFila = ds.Tables(0).Rows(0)
            End If
        Catch ex As Exception
            If Not SinErrores And Not EsServicio Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro_SQL")
            Else
                ' sin errores, dejo el programa continuar solo
                Throw New Exception(ex.Message & vbCrLf & "SQL: " & Clausula_SQL)
            End If
        End Try

        Return DatFila

    End Function
#Region "Exportacion Tabla a txt"

    ''' <summary>
    ''' For a table CLIENTES with String(10) NOMBRE, Int32 ID, DateTime ALTA and Boolean ACTIVO, the
    ''' header is
    ''' "TABLA:CLIENTES|CAMPOS:NOMBRE:SYSTEM.STRING(0;10),ID:SYSTEM.INT32(10;25),ALTA:SYSTEM.DATETIME(35;19),ACTIVO:SYSTEM.BOOLEAN(54;1),",
    ''' with a trailing comma. Each data line is then 55 characters wide. The two passes use the
    ''' same type rules, so the offsets in the header match the rows.
    ''' </summary>
    Public Shared Sub TablaATxt(ByVal Tabla As DataTable, _
                                ByVal RutaFichero As String, _
                                Optional ByVal Roman8 As Boolean = False, _
                                Optional ByVal Version As String = "")

        ' FreeFile returns an unused file number. Output mode overwrites any existing file, and
        ' LockReadWrite keeps other handles out until FileClose.
        Dim Salida As Integer = FreeFile()
        Try
            FileOpen(Salida, RutaFichero, OpenMode.Output, OpenAccess.Write, OpenShare.LockReadWrite)
            Dim LineaCabecera As String
            If Version = "" Then
                LineaCabecera = "TABLA:" & Tabla.TableName & "|CAMPOS:"
            Else
                LineaCabecera = "VERSION:" & Version & "|TABLA:" & Tabla.TableName & "|CAMPOS:"
            End If
            Dim Posicion As Integer = 0
            For Each Columna As DataColumn In Tabla.Columns
                ' Nombre:Ltrabajo(Posicion;Longitud),
                Dim Tipo As String = Columna.DataType.ToString.ToUpper
                Select Case Tipo
                    Case "SYSTEM.STRING"
                        ' Strings of 256 or more characters, or with no length limit (-1), are
                        ' left out of both the header and the rows, so the offsets of the columns
                        ' after them stay right.
                        If Columna.MaxLength >= 0 And Columna.MaxLength < 256 Then
                            LineaCabecera &= Columna.ColumnName & ":" & Columna.DataType.ToString.ToUpper & _
                                              "(" & Posicion.ToString & ";" & Columna.MaxLength.ToString & "),"
                            ' Each offset is the sum of the widths of the columns written before
                            ' it.
                            Posicion += Columna.MaxLength
                        End If
                    Case "SYSTEM.DOUBLE", _
                         "SYSTEM.DECIMAL", _
                         "SYSTEM.INT32", _
                         "SYSTEM.INT16", _
                         "SYSTEM.SINGLE"
                        ' Every numeric type, from Int16 to Decimal, gets a fixed 25-character
                        ' slot.
                        LineaCabecera &= Columna.ColumnName & ":" & Columna.DataType.ToString.ToUpper & _
                                      "(" & Posicion.ToString & ";25" & "),"
                        Posicion += 25
                    Case "SYSTEM.DATETIME"
                        LineaCabecera &= Columna.ColumnName & ":" & Columna.DataType.ToString.ToUpper & _
                                      "(" & Posicion.ToString & ";19" & "),"
                        Posicion += 19
                    Case "SYSTEM.BOOLEAN"
                        LineaCabecera &= Columna.ColumnName & ":" & Columna.DataType.ToString.ToUpper & _
                                      "(" & Posicion.ToString & ";1" & "),"
                        Posicion += 1
                    ' Byte-array columns are skipped without notice, in both the header and the
                    ' rows.
                    Case "SYSTEM.BYTE[]"
                    ' Inside a service, the throw ends the export and the Catch closes the file.
                    ' Interactively, the message box is shown and the column is simply left out of
                    ' the file.
                    Case Else
                        If EsServicio Then
                            Throw New Exception("TIPO NO SOPORTADO " & Columna.ColumnName)
                        Else
                            MsgBox("TIPO NO SOPORTADO " & Columna.ColumnName)
                        End If
                End Select
            Next
            PrintLine(Salida, LineaCabecera)
            For Each Fila As DataRow In Tabla.Rows
                Dim Linea As String = ""
                For Each Columna As DataColumn In Tabla.Columns
                    Dim Tipo As String = Columna.DataType.ToString.ToUpper
                    Select Case Tipo
                        Case "SYSTEM.STRING"
                            If Columna.MaxLength >= 0 And Columna.MaxLength < 256 Then
                                ' CR and LF are removed so each row stays on one line. A DBNull
                                ' value prints as "", which becomes all spaces.
                                Linea &= Fila.Item(Columna).ToString.Replace(vbCr, "").Replace(vbLf, "").PadRight(Columna.MaxLength)
                            End If
                        Case "SYSTEM.DOUBLE", _
                             "SYSTEM.DECIMAL", _
                             "SYSTEM.INT32", _
                             "SYSTEM.INT16", _
                             "SYSTEM.SINGLE"
                            ' The padding comes before the comma-to-point swap, and the swap keeps
                            ' the length. Under a culture with a decimal comma, 3,5 becomes "3.5"
                            ' followed by 22 spaces. The padding never cuts a longer value.
                            Linea &= Fila.Item(Columna).ToString.PadRight(25).Replace(",", ".")
                        Case "SYSTEM.DATETIME"
                            ' "dd/MM/yyyy HH:mm:ss" is 19 characters, so a null date is written as
                            ' 19 spaces to keep the width.
                            If IsDBNull(Fila.Item(Columna)) Then
                                Linea &= "                   "
                            Else
                                Linea &= Format(Fila.Item(Columna), "dd/MM/yyyy HH:mm:ss")
                            End If
                        Case "SYSTEM.BOOLEAN"
                            ' si es BBDD puede ser nul
                            If Not IsDBNull(Fila.Item(Columna)) AndAlso CBool(Fila.Item(Columna)) Then
                                Linea &= "V"
                            Else
                                Linea &= "F"
                            End If
                        Case "SYSTEM.BYTE[]"
                        Case Else
                            ' The header pass has already reported the column once.
                            If EsServicio Then
                                Throw New Exception("TIPO NO SOPORTADO " & Columna.ColumnName)
                            End If
                    End Select
                Next
                PrintLine(Salida, Linea)
            Next
            FileClose(Salida)
            ' The conversion runs after FileClose, on the finished file.
            If Roman8 Then CharConverter("WINDOWS", "ROMAN8SA", RutaFichero, "")
        Catch ex As Exception
            ' Closes the file number on any error. The new exception adds the file path and keeps
            ' the original as InnerException.
            FileClose(Salida)
            Throw New Exception(ex.Message & " Fichero: " & RutaFichero, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes every table of the DataSet into one file, each as its own header line followed by its
    ''' rows. The format is the same as TablaATxt's, with Posicion restarting at 0 for each table.
    ''' </summary>
    Public Shared Sub DataSetATxt(ByVal ds As DataSet, _
                                  ByVal RutaFichero As String, _
                                  Optional ByVal Roman8 As Boolean = False, _
                                  Optional ByVal Version As String = "")

        Dim Salida As Integer = FreeFile()
        Try
            FileOpen(Salida, RutaFichero, OpenMode.Output, OpenAccess.Write, OpenShare.LockReadWrite)
            Dim LineaCabecera As String
            ' Tabla has no declared type, so its members are reached through late binding.
            For Each Tabla In ds.Tables
                Dim Posicion As Integer = 0
                If Version = "" Then
                    LineaCabecera = "TABLA:" & Tabla.TableName & "|CAMPOS:"
                Else
                    LineaCabecera = "VERSION:" & Version & "|TABLA:" & Tabla.TableName & "|CAMPOS:"
                End If
                For Each Columna As DataColumn In Tabla.Columns
                    ' Nombre:Ltrabajo(Posicion;Longitud),
                    Dim Tipo As String = Columna.DataType.ToString.ToUpper
                    Select Case Tipo
                        Case "SYSTEM.STRING"
                            If Columna.MaxLength >= 0 And Columna.MaxLength < 256 Then
                                LineaCabecera &= Columna.ColumnName & ":" & Columna.DataType.ToString.ToUpper & _
                                                  "(" & Posicion.ToString & ";" & Columna.MaxLength.ToString & "),"
                                Posicion += Columna.MaxLength
                            End If
                        Case "SYSTEM.DOUBLE", _
                             "SYSTEM.DECIMAL", _
                             "SYSTEM.INT32", _
                             "SYSTEM.INT16", _
                             "SYSTEM.SINGLE"
                            LineaCabecera &= Columna.ColumnName & ":" & Columna.DataType.ToString.ToUpper & _
                                          "(" & Posicion.ToString & ";25" & "),"
                            Posicion += 25
                        Case "SYSTEM.DATETIME"
                            LineaCabecera &= Columna.ColumnName & ":" & Columna.DataType.ToString.ToUpper & _
                                          "(" & Posicion.ToString & ";19" & "),"
                            Posicion += 19
                        Case "SYSTEM.BOOLEAN"
                            LineaCabecera &= Columna.ColumnName & ":" & Columna.DataType.ToString.ToUpper & _
                                          "(" & Posicion.ToString & ";1" & "),"
                            Posicion += 1
                        Case "SYSTEM.BYTE[]"
                        Case Else
                            If EsServicio Then
                                Throw New Exception("TIPO NO SOPORTADO " & Columna.ColumnName)
                            Else
                                MsgBox("TIPO NO SOPORTADO " & Columna.ColumnName)
                            End If
                    End Select
                Next
                PrintLine(Salida, LineaCabecera)
                For Each Fila As DataRow In Tabla.Rows
                    Dim Linea As String = ""
                    For Each Columna As DataColumn In Tabla.Columns
                        Dim Tipo As String = Columna.DataType.ToString.ToUpper
                        Select Case Tipo
                            Case "SYSTEM.STRING"
                                If Columna.MaxLength >= 0 And Columna.MaxLength < 256 Then
                                    Linea &= Fila.Item(Columna).ToString.Replace(vbCr, "").Replace(vbLf, "").PadRight(Columna.MaxLength)
                                End If
                            Case "SYSTEM.DOUBLE", _
                                 "SYSTEM.DECIMAL", _
                                 "SYSTEM.INT32", _
                                 "SYSTEM.INT16", _
                                 "SYSTEM.SINGLE"
                                Linea &= Fila.Item(Columna).ToString.PadRight(25).Replace(",", ".")
                            Case "SYSTEM.DATETIME"
                                If IsDBNull(Fila.Item(Columna)) Then
                                    Linea &= "                   "
                                Else
                                    Linea &= Format(Fila.Item(Columna), "dd/MM/yyyy HH:mm:ss")
                                End If
                            Case "SYSTEM.BOOLEAN"
                                ' si es BBDD puede ser nul
                                If CBool(If(Not Fila.Item(Columna) Is DBNull.Value AndAlso Fila.Item(Columna), True, False)) Then
                                    Linea &= "V"
                                Else
                                    Linea &= "F"
                                End If
                            Case "SYSTEM.BYTE[]"
                            Case Else
                                ' The header pass has already reported the column once.
                                If EsServicio Then
                                    Throw New Exception("TIPO NO SOPORTADO " & Columna.ColumnName)
                                End If
                        End Select
                    Next
                    PrintLine(Salida, Linea)
                Next
            Next
            FileClose(Salida)
            ' One conversion covers the whole file after all the tables are written.
            If Roman8 Then CharConverter("WINDOWS", "ROMAN8SA", RutaFichero, "")
        Catch ex As Exception
            FileClose(Salida)
            Throw New Exception(ex.Message & " Fichero: " & RutaFichero, ex)
        End Try

    End Sub

#End Region

End Class
