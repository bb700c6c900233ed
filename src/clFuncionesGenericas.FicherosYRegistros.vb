Option Strict Off

Imports MySql.Data.MySqlClient

Partial Public Class clFuncionesGenericas
    '-----------------------------------------------------------------------------------------------
    ' 23/03/2005: Añade la función GetmysqlTypeDefaultValue
    '-----------------------------------------------------------------------------------------------
    ' 28/09/2005: Modifica VisualizarPdf, para poder leer pdf de solo lectura (copia en carpeta 
    '             temporal)
    '-----------------------------------------------------------------------------------------------
    ' 30/09/2005: Añade función HashdeFichero
    '-----------------------------------------------------------------------------------------------

    Public Shared Function GetmysqlTypeDefaultValue(ByVal sysType As Type) As Object

        ' Maps a .NET type to a default value. The numeric cases and Byte() all return a boxed
        ' Integer 0, not a value of the requested type. Char returns an empty String. Date and any
        ' type not listed return Nothing.
        If sysType Is GetType(String) Then
            Return ""
        ElseIf sysType Is GetType(Integer) Then
            Return 0
        ElseIf sysType Is GetType(Boolean) Then
            Return False
        ElseIf sysType Is GetType(Date) Then
            Return Nothing
        ElseIf sysType Is GetType(Char) Then
            Return ""
        ElseIf sysType Is GetType(Decimal) Then
            Return 0
        ElseIf sysType Is GetType(Double) Then
            Return 0
        ElseIf sysType Is GetType(Single) Then
            Return 0
        ElseIf sysType Is GetType(Byte()) Then
            Return 0
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Opens a PDF with the program the shell associates with it. When VisualizaCopia is True it
    ''' opens a numbered copy made in RutaTemporal instead of the file itself. Errors are shown in a
    ''' message box and never thrown to the caller.
    ''' </summary>
    Public Shared Sub VisualizarPdf(ByVal RutaTemporal As String, ByVal Fichero As String, ByVal VisualizaCopia As Boolean)
        Dim FicheroCopia As String
        Dim Contador As Integer
        Dim NombreBase As String

        Try
            If VisualizaCopia Then

                If Not System.IO.Directory.Exists(RutaTemporal) Then System.IO.Directory.CreateDirectory(RutaTemporal)
                Try
                    ' Removes copies left by earlier calls. Any failure is ignored, such as a copy
                    ' still open in a viewer or no matching files.
                    Kill(RutaTemporal & "\*.pdf")
                Catch ex As Exception
                End Try

                NombreBase = System.IO.Path.GetFileNameWithoutExtension(Fichero)

                If Not System.IO.Directory.Exists(RutaTemporal) Then System.IO.Directory.CreateDirectory(RutaTemporal)

                NombreBase = System.IO.Path.GetFileNameWithoutExtension(Fichero)
                ' Finds the first free numbered name. Contador starts at 0, so for "Informe.pdf"
                ' it tries "Informe-1.pdf", then "Informe-2.pdf" and so on, until one does not
                ' exist.
                Do
                    Contador += 1
                    FicheroCopia = RutaTemporal & "\" & NombreBase & "-" & Trim(Str(Contador)) & ".pdf"
                Loop While System.IO.File.Exists(FicheroCopia)

                System.IO.File.Copy(Fichero, FicheroCopia)
                Process.Start(FicheroCopia)

            Else

                Process.Start(Fichero)

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub


    ' Servicio de Encriptación Segura
    Public Shared Function FEncS(ByVal X As String, ByVal Jco0 As String, ByVal Jcd0 As String, ByVal Xs0 As Long) As String
        ' With Xs0 = 0 it only expands alphabet tags. Otherwise it maps X one character at a time,
        ' from the input alphabet to the output alphabet, with a shift drawn from a seeded
        ' pseudorandom sequence. The sign of Xs0 picks the direction.
        Dim C As String
        Dim Xs, N, LI, LJ, LK, Js, LL, Q, J, K, RJ As Long   'Enteros largos
        Dim I As Integer
        Dim P, PP, RC As String
        Dim ZX As String
        Dim ID As Long, PQ As Integer

        FEncS = ""
        If Xs0 = 0 Then
            ' Desencriptación
            ZX = X
nd0:
            ID = 0
            ' Each recognised tag at the front is removed, and its character set is appended to
            ' the result. Only "[V]" adds no characters.
            If Left(ZX, 3) = "[V]" Then
                ' Codificar Visible
                FEncS = FEncS + ""
                ZX = Mid(ZX, 4)
                ID = 1
            End If

            If Left(ZX, 4) = "[AM]" Then
                ' Codificar Alfabético Mayúsculas
                FEncS = FEncS + "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
                ZX = Mid(ZX, 5)
                ID = 1
            End If

            If Left(ZX, 4) = "[Am]" Then
                ' Codificar Alfabético Minúsculas
                FEncS = FEncS + "abcdefghijklmnopqrstuvwxyz"
                ZX = Mid(ZX, 5)
                ID = 1
            End If

            If Left(ZX, 3) = "[N]" Then
                ' Codificar Numérico
                FEncS = FEncS + "0123456789"
                ZX = Mid(ZX, 4)
                ID = 1
            End If

            If Left(ZX, 4) = "[AN]" Then
                ' Codificar Alfanumérico
                FEncS = FEncS + "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
                ZX = Mid(ZX, 5)
                ID = 1
            End If

            If Left(ZX, 5) = "[JO1]" Then
                ' Codificar Job Ordering 1
                FEncS = FEncS + "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789ÁÉÍÓÚáéíóúÄËÏÖÜäëïöüÂÊÎÔÛâêîôûºªÑñÇç'.,+-_@/\* =#|!:;$%&"
                ZX = Mid(ZX, 6)
                ID = 1
            End If

            If Left(ZX, 5) = "[JD1]" Then
                ' Codificar Job Displaying 1
                FEncS = FEncS + "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789ÁÉÍÓÚáéíóúÄËÏÖÜäëïöüÂÊÎÔÛâêîôûºªÑñÇç'.,+-_@/\*)=#|!:;$%&"
                ZX = Mid(ZX, 6)
                ID = 1
            End If

            ' Loops again while any tag matched, so tags can be chained. For example, "[AM][N]xyz"
            ' expands to the 26 capital letters, then the ten digits, then "xyz".
            If ID Then GoTo nd0

            FEncS = FEncS + ZX
            Exit Function
        End If

        ' Seeds whose absolute value is below 100,000,000 raise runtime error 11, so a nonzero
        ' seed needs at least nine digits.
        If Math.Abs(Xs0) < 100000000 Then
            Error 11
        End If

        ' A positive seed maps from the Jco0 alphabet to the Jcd0 alphabet, and a negative seed
        ' maps the other way. In both directions Q comes from the Jcd0 side, so a round trip only
        ' lines up when both expanded alphabets have the same length.
        PQ = Math.Sign(Xs0)
        If PQ > 0 Then
            PP = Jco0 : P = Jcd0
        Else
            PP = Jcd0 : P = Jco0
        End If

        ' Both alphabets may be written with tags, so they are expanded through the Xs0 = 0 path
        ' before use.
        PP = FEncS(PP, "", "", 0)
        P = FEncS(P, "", "", 0)

        LL = Len(PP)
        LI = Len(P)

        ' A True comparison is -1 in VB, so an empty alphabet gives 0 + (-256 * -1) = 256. That is
        ' the full range of character codes used by the Asc and Chr branches below.
        LJ = LL + (-256 * (LL = 0))
        LK = LI + (-256 * (LI = 0))

        If PQ > 0 Then
            Q = LK
        Else
            Q = LJ
        End If

        ' The text length is mixed into the working seed, so equal seeds give different sequences
        ' for texts of different length. For example, seed 123456789 with a 3-character text
        ' starts at 123456789 + 1835871 = 125292660. Output length always equals input length, so
        ' decoding rebuilds the same start.
        Xs = Math.Abs(Xs0) + (611957 * (Len(X) Mod 1000))

        ' N is the running offset. It starts from the seed, and after each character it is
        ' advanced by the plaintext position.
        N = Math.Abs(Xs0) Mod Q

        For I = 1 To Len(X)
            C = Mid(X, I, 1)

            ' With an alphabet, J is the 1-based position of the character in it. Without one, J
            ' is the character code plus 1.
            If LL Then
                J = InStr(PP, C)
            Else
                J = Asc(C) + 1
            End If

            ' A character missing from the input alphabet clears the result and raises runtime
            ' error 11.
            If J = 0 Then FEncS = "" : Error 11

            ' This is one step of the multiplicative generator x = 16807·x mod (2^31 − 1),
            ' computed by Schrage's split. Here 127773 is the integer part of M/16807 and 2836 is
            ' the remainder, which keeps the intermediate values within range.
            Xs = (16807 * (Xs Mod 127773)) - (2836 * (Xs \ 127773))
            If (Xs < 0) Then Xs = Xs + 2147483647

            ' Xs/M lies strictly between 0 and 1, so Js falls in 0 to Q−1.
            Js = (Int(((Xs / 2147483647) * Q)))

            ' Adding 2Q keeps the sum positive when decoding subtracts up to 2Q−2. Example with Q
            ' = 10, J = 3, Js = 4, N = 7: encoding gives (2 + 11 + 20) Mod 10 + 1 = 4. Decoding J
            ' = 4 gives (3 − 11 + 20) Mod 10 + 1 = 3, the original position.
            K = (((J - 1) + (PQ * (Js + N))) + (2 * Q)) Mod Q + 1

            ' RJ is the plaintext position in both directions, so N evolves identically when
            ' encoding and decoding.
            If PQ > 0 Then
                RJ = J
            Else
                RJ = K
            End If

            N = ((N + (RJ * 17)) Mod Q)

            If LI Then
                RC = Mid$(P, K, 1)
            Else
                RC = Chr(K - 1)
            End If

            FEncS = FEncS + RC
        Next
    End Function

    Public Shared Function FRndL(ByVal Xs0 As Double) As Double
        ' Xs is Static, so the generator state persists between calls and is shared by every
        ' caller.
        Static Xs As Double
        Dim Js As Double
        Dim Xsm As Double
        Const mA = 16807#          ' multiplier 
        Const M = 2147483647   ' 2^31 - 1

        ' A nonzero argument reseeds with its absolute value. A negative argument only sets the
        ' seed and returns 0 without drawing a number.
        If Xs0 <> 0 Then
            Xs = Math.Abs(Xs0)       ' Semilla: obligatorio distinto de cero
            If Xs0 < 0 Then GoTo ndx
        End If

        ' If the generator was never seeded, it starts from a fixed value.
        If Xs = 0 Then Xs = 1718281829.0#

        ' Base: asignación con redondeo
        Xs = (mA * (Xs Mod 127773)) - (2836 * (CLng(Xs) \ 127773))

        If Xs < 0 Then Xs = Xs + M   ' algoritmo
        Js = Xs / M        ' Número pseudoaleatorio
        FRndL = Js
ndx:
    End Function


    ''' <summary>
    ''' Returns the SHA-1 digest of the file's contents as 40 lowercase hex characters.
    ''' </summary>
    Public Shared Function HashdeFichero(ByVal NombreFichero As String) As String
        ' Genera un Hash de tipo SHA1 de un fichero
        Dim SH As Security.Cryptography.SHA1CryptoServiceProvider = New Security.Cryptography.SHA1CryptoServiceProvider
        Dim FS As IO.FileStream
        Dim ByteSalida() As Byte

        FS = IO.File.OpenRead(NombreFichero)
        ByteSalida = SH.ComputeHash(FS)
        FS.Close()
        Return ByteArrayAString(ByteSalida)
    End Function


    Public Shared Function ByteArrayAString(ByVal arrInput() As Byte) As String
        ' Convierte un ByteArray a String
        Dim sb As New Text.StringBuilder(arrInput.Length)
        ' Each byte becomes two lowercase hex digits. For example, 10 gives "0a" and 255 gives
        ' "ff".
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    Public Shared Function PrevInstance() As Boolean
        ' Si hay una instancia ejecutada
        Dim P() As Process = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
        ' Matching is by process name only. More than one entry means another process with the
        ' same name is running besides this one.
        If UBound(P) > 0 Then
            Return True

        Else
            Return False
        End If
    End Function


    Public Shared Function arraysIguales(ByVal a1() As Byte, ByVal a2() As Byte) As Boolean
        ' If both arrays are Nothing the result is True. If only one is Nothing the result is
        ' False.
        If (a1 Is Nothing) Or (a2 Is Nothing) Then Return (a1 Is Nothing) And (a2 Is Nothing)
        If a1.Length <> a2.Length Then Return False
        For i As Integer = 0 To a1.Length - 1
            If a1(i) <> a2(i) Then
                Return False
            End If
        Next i
        Return True
    End Function

    ' Devuelve Nothing si hay error en la Lectura
    Public Shared Function FicheroAArrayBytes(ByVal RutaFichero As String) As Byte()
        Dim FS As IO.FileStream
        Dim Bytes() As Byte = Nothing
        Try
            Dim Datos() As Byte
            FS = IO.File.OpenRead(RutaFichero)
            ' The array is sized to the file length, so an empty file gives an empty array. The
            ' file is read with a single Read call.
            ReDim Datos(FS.Length - 1)
            FS.Read(Datos, 0, FS.Length)
            FS.Close()
            Bytes = Datos
        Catch ex As Exception
            ' When EsServicio is set, the error is rethrown wrapped instead of shown in a message
            ' box. Otherwise the function returns Nothing after the message.
            If EsServicio Then Throw New Exception(ex.Message, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
        Return Bytes
    End Function

    Public Shared Function FilasNoEliminadas(ByVal Tabla As DataTable) As Integer
        ' Devuelve el número de filas de un DataTable que no están marcadas para eliminar
        Dim DR As DataRow
        Dim NumR As Integer
        Try
            ' Rows marked Deleted stay in Tabla.Rows until changes are accepted, which is why they
            ' are skipped here. If an error is shown instead of thrown, the function returns 0.
            For Each DR In Tabla.Rows
                If DR.RowState <> DataRowState.Deleted Then
                    NumR += 1
                End If
            Next
            Return (NumR)
        Catch ex As Exception
            If EsServicio Then Throw New Exception(ex.Message, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error FilasNoEliminadas")
        End Try
    End Function

    Public Shared Function CopiaRegistro(ByVal RegistroOrigen As DataRow, ByVal RegistroDestino As DataRow) As Boolean
        ' Devuelve True si se realiza la copia total del registro
        Dim todoOk As Boolean
        Dim Columna, i As Integer
        Dim NombreColumna As String
        Try
            todoOk = True
            ' Columns are matched by name from the destination's schema. A column missing from the
            ' source, or a value the destination rejects, is skipped and makes the result False,
            ' but the remaining columns are still copied.
            For i = 0 To RegistroDestino.Table.Columns.Count - 1
                NombreColumna = RegistroDestino.Table.Columns(i).ColumnName
                Try
                    RegistroDestino.Item(NombreColumna) = RegistroOrigen.Item(NombreColumna)
                Catch ex As Exception
                    todoOk = False
                End Try
            Next
            Return (todoOk)
        Catch ex As Exception
            If EsServicio Then Throw New Exception(ex.Message, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error CopiaRegistro")
        End Try
    End Function

    ' Esta función devuelve todos los ficheros incluidos todos los subdirectorios
    Public Shared Sub ObtieneFicherosRecursivo(ByVal Ruta As String, ByRef Ficheros() As String)
        Dim Directorio As String
        Dim Inicio As Integer
        ' Appends to the existing array rather than replacing it. Each folder's files come before
        ' those of its subfolders, walking depth first.
        Dim FicherosRuta() As String = System.IO.Directory.GetFiles(Ruta)
        If Not IsNothing(Ficheros) Then
            Inicio = Ficheros.Length
        End If

        ' Grows the array by the new files. With 3 existing entries and 2 new files, the upper
        ' bound becomes 2 − 1 + 3 = 4 and copying starts at index 3. A folder with no files and a
        ' Nothing array gives an empty array.
        ReDim Preserve Ficheros(FicherosRuta.Length - 1 + Inicio)
        FicherosRuta.CopyTo(Ficheros, Inicio)

        For Each Directorio In System.IO.Directory.GetDirectories(Ruta)
            ObtieneFicherosRecursivo(Directorio, Ficheros)
        Next
    End Sub

    Public Shared Function ValorN(ByVal Valor As Object) As Double
        Try
            ' Relies on the implicit conversion allowed by Option Strict Off. If the conversion
            ' throws, for example on text that is not a number, the result is 0.
            Return Valor
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function DateToString(ByVal dDate As Date) As String
        ' Gives yyyyMMdd, with month and day padded by keeping the last two characters of "0" plus
        ' the number. For example, 5 March 2009 gives "20090305".
        Return Year(dDate) & Right("0" & Month(dDate), 2) & Right("0" & dDate.Day, 2)
    End Function

    Public Shared Function DateTimeToString(ByVal dDateTime As Date) As String
        ' Same padding as DateToString, extended to yyyyMMddHHmmss.
        Return Year(dDateTime) & Right("0" & Month(dDateTime), 2) & Right("0" & dDateTime.Day, 2) & Right("0" & Hour(dDateTime), 2) & Right("0" & Minute(dDateTime), 2) & Right("0" & Second(dDateTime), 2)
    End Function

    Public Shared Function TimeToString(ByVal dTime As Date) As String
        Return Right("0" & Hour(dTime), 2) & ":" & Right("0" & Minute(dTime), 2) & ":" & Right("0" & Second(dTime), 2)
    End Function

    Public Shared Function StringToDate(ByVal sDate As String) As Date
        ' "?" matches any single character, so "2009-03-05" and "2009/03/05" both pass. The month
        ' and day are then read at positions 6 and 9.
        If sDate Like "????-??-??" Or sDate Like "????/??/??" Then
            Return DateSerial(Left(sDate, 4), Mid(sDate, 6, 2), Mid(sDate, 9, 2))
        ElseIf Len(sDate) <= 8 Then
            Return DateSerial(Left(sDate, 4), Mid(sDate, 5, 2), Mid(sDate, 7, 2))
        Else
            Return New Date(Left(sDate, 4), Mid(sDate, 5, 2), Mid(sDate, 7, 2), Mid(sDate, 9, 2), Mid(sDate, 11, 2), Mid(sDate, 13, 2))
        End If
    End Function

    ''' <summary>
    ''' Loads the rows matching the clauses into table "TABLA" and writes Valores(C) into column
    ''' Campos(C) of the first row only. It then saves through the adapter. Valores needs at least
    ''' as many entries as Campos.
    ''' </summary>
    Public Shared Sub ActualizaRegistro(ByVal Conexion As SqlClient.SqlConnection, ByVal Clausula_FROM As String, ByVal Clausula_WHERE As String, ByVal Campos() As String, ByVal Valores() As Object, Optional ByVal bSinMensajesError As Boolean = False)
        ' Actualiza Varios Campos de un Registro
        Dim DS As DataSet
        Dim DR As DataRow
        Dim SDA As SqlClient.SqlDataAdapter
        Dim C As Integer
        Dim SCB As SqlClient.SqlCommandBuilder

        Dim Modificado As Boolean
        Try
            DS = New DataSet
            If Trim(Clausula_WHERE) <> "" Then
                SDA = New SqlClient.SqlDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";", Conexion)
            Else
                SDA = New SqlClient.SqlDataAdapter("SELECT * FROM " & Clausula_FROM & ";", Conexion)
            End If
            Try
                TSFill(SDA, DS, "TABLA", 2500)

                ' No matching row is treated as an error and handled by the catch below.
                If DS.Tables(0).Rows.Count = 0 Then Throw New Exception("Registro no encontrado")

                DR = DS.Tables("TABLA").Rows(0)
                ' Creating the command builder gives the adapter the update commands used by
                ' TSUpdate.
                SCB = New SqlClient.SqlCommandBuilder(SDA)

                For C = 0 To Campos.Length - 1
                    DR.Item(Campos(C)) = Valores(C)
                Next

                TSUpdate(SDA, DS, "TABLA", 20000)

            Catch ex As Exception
                ' Errors are rethrown when the caller asked for no messages or when EsServicio is
                ' set. Otherwise they are shown and the update is abandoned.
                If bSinMensajesError Or EsServicio Then Throw New Exception(ex.Message, ex)
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
            End Try
        Catch ex As Exception
            If bSinMensajesError Or EsServicio Then Throw New Exception(ex.Message, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the SQL Server overload, but through the MySQL adapter, command builder and
    ''' the TSFillMySQL and TSUpdateMySQL helpers.
    ''' </summary>
    Public Shared Sub ActualizaRegistro(ByVal Conexion As MySqlConnection, ByVal Clausula_FROM As String, ByVal Clausula_WHERE As String, ByVal Campos() As String, ByVal Valores() As Object, Optional ByVal bSinMensajesError As Boolean = False)
        ' Actualiza Varios Campos de un Registro
        Dim DS As DataSet
        Dim DR As DataRow
        Dim SDA As MySqlDataAdapter
        Dim C As Integer
        Dim SCB As MySqlCommandBuilder

        Dim Modificado As Boolean
        Try
            DS = New DataSet
            If Trim(Clausula_WHERE) <> "" Then
                SDA = New MySqlDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";", Conexion)
            Else
                SDA = New MySqlDataAdapter("SELECT * FROM " & Clausula_FROM & ";", Conexion)
            End If
            Try
                TSFillMySQL(SDA, DS, "TABLA", 2500)

                If DS.Tables(0).Rows.Count = 0 Then Throw New Exception("Registro no encontrado")

                DR = DS.Tables("TABLA").Rows(0)
                SCB = New MySqlCommandBuilder(SDA)

                For C = 0 To Campos.Length - 1
                    DR.Item(Campos(C)) = Valores(C)
                Next

                ' Actualizar Registro si es diferente
                TSUpdateMySQL(SDA, DS, "TABLA", 2500)

            Catch ex As Exception
                If bSinMensajesError Or EsServicio Then Throw New Exception(ex.Message, ex)
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
            End Try
        Catch ex As Exception
            If bSinMensajesError Or EsServicio Then Throw New Exception(ex.Message, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
        End Try
    End Sub

    ''' <summary>
    ''' Same steps for an OLE DB connection. Here 20000 is passed to both TSFill and TSUpdate.
    ''' </summary>
    Public Shared Sub ActualizaRegistro(ByVal Conexion As System.Data.OleDb.OleDbConnection, ByVal Clausula_FROM As String, ByVal Clausula_WHERE As String, ByVal Campos() As String, ByVal Valores() As Object, Optional ByVal bSinMensajesError As Boolean = False)
        ' Actualiza Varios Campos de un Registro
        Dim DS As DataSet
        Dim DR As DataRow
        Dim SDA As OleDb.OleDbDataAdapter
        Dim C As Integer
        Dim SCB As OleDb.OleDbCommandBuilder

        Dim Modificado As Boolean
        Try
            DS = New DataSet
            If Trim(Clausula_WHERE) <> "" Then
                SDA = New OleDb.OleDbDataAdapter("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";", Conexion)
            Else
                SDA = New OleDb.OleDbDataAdapter("SELECT * FROM " & Clausula_FROM & ";", Conexion)
            End If
            Try
                TSFill(SDA, DS, "TABLA", 20000)

                If DS.Tables(0).Rows.Count = 0 Then Throw New Exception("Registro no encontrado")

                DR = DS.Tables("TABLA").Rows(0)
                SCB = New OleDb.OleDbCommandBuilder(SDA)

                For C = 0 To Campos.Length - 1
                    DR.Item(Campos(C)) = Valores(C)
                Next

                ' Actualizar Registro si es diferente
                TSUpdate(SDA, DS, "TABLA", 20000)

            Catch ex As Exception
                If bSinMensajesError Or EsServicio Then Throw New Exception(ex.Message, ex)
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
            End Try
        Catch ex As Exception
            If bSinMensajesError Or EsServicio Then Throw New Exception(ex.Message, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Lee_Registro")
        End Try
    End Sub

    Public Shared Sub CreaEstructuraDirectorio(ByVal Ruta As String)
        Dim Directorio As String
        Dim Rutas() As String = Ruta.Split("\")
        Dim I As Integer
        Directorio = ""
        ' Creates each level of the path in turn. For example, "C:\A\B" checks "C:\", then
        ' "C:\A\", then "C:\A\B\". A failure at one level is ignored and the next level is still
        ' attempted.
        For I = 0 To Rutas.Length - 1
            Try
                Directorio &= Rutas(I) & "\"
                If Not IO.Directory.Exists(Directorio) Then
                    IO.Directory.CreateDirectory(Directorio)
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

End Class
