Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports C1.Win.C1Command
Imports C1.Win.C1TrueDBGrid
Imports MySql.Data.MySqlClient

Partial Public Class clFuncionesGenericas

    ''' <summary>
    ''' Devuelve la cadena de texto de una fecha en el formato de fecha y hora MySQL.
    ''' </summary>
    ''' <param name="FechaHora">Fecha y hora de la que obtenemos la cadena de formato</param>
    ''' <returns>String con la fecha dada en formato MySQL</returns>
    ''' <remarks>YYYYMMDDHHMMSS</remarks>

    Public Shared Function FechaHoraMySQL(ByVal FechaHora As Date) As String

        Return FechaHora.Year.ToString() _
       & FechaHora.Month.ToString().PadLeft(2, "0") _
       & FechaHora.Day.ToString().PadLeft(2, "0") _
       & FechaHora.Hour.ToString().PadLeft(2, "0") _
       & FechaHora.Minute.ToString().PadLeft(2, "0") _
       & FechaHora.Second.ToString().PadLeft(2, "0")

    End Function

    ''' <summary>
    ''' Devuelve la cadena de texto de una fecha en el formato de fecha SQL (dd/mm/yyyy)
    ''' </summary>
    ''' <param name="FechaHora">Fecha de la que se obtiene la cadena de formato</param>
    ''' <returns>String con la fecha dada en formato SQL</returns>
    ''' <remarks>DD/MM/YYYY</remarks>

    Public Shared Function FechaSQL(ByVal FechaHora As Date) As String

        Return FechaHora.Day & "/" & FechaHora.Month & "/" & FechaHora.Year

    End Function

    ''' <summary>
    ''' Devuelve la cadena de texto de una fecha en el formato de fecha de ACCESS
    ''' </summary>
    ''' <param name="FechaHora">Fecha de la que obtenemos el formato</param>
    ''' <returns>String con la fecha dada en formato de fecha de ACCESS</returns>
    ''' <remarks>#MM/DD/YYYY#</remarks>

    Public Shared Function FechaAccess(ByVal FechaHora As Date) As String

        Return "#" & FechaHora.Month() & "/" & FechaHora.Day() & "/" & FechaHora.Year() & "#"

    End Function

    ''' <summary>
    ''' Función que nos devuelve cadena de texto con la fecha enviada.
    ''' </summary>
    ''' <param name="Fecha">Fecha de la que obtenemos la cadena de formato.</param>
    ''' <param name="Formato">Formato de la fecha a obtener.</param>
    ''' <returns>Devuelve la cadena de la fecha dada en diferentes formatos</returns>
    ''' <remarks>Posibles formatos:
    ''' 1 - formato Castellano de fecha: "1   de   Enero   de   2009".
    ''' 2 - formato de fecha y hora: "01/01/2009 10:26:53".
    ''' Por defecto: "1 de Enero de 2009"</remarks>

    Public Shared Function FechaEnCastellano(ByVal Fecha As Date, ByVal Formato As Integer) As String

        ' Paso el mes a una cadena de texto

        Dim vMeses(11) As String
        vMeses(0) = "Enero"
        vMeses(1) = "Febrero"
        vMeses(2) = "Marzo"
        vMeses(3) = "Abril"
        vMeses(4) = "Mayo"
        vMeses(5) = "Junio"
        vMeses(6) = "Julio"
        vMeses(7) = "Agosto"
        vMeses(8) = "Septiembre"
        vMeses(9) = "Octubre"
        vMeses(10) = "Noviembre"
        vMeses(11) = "Diciembre"

        Dim sDia, sMes, sAAAA As String

        sDia = Fecha.Day.ToString()
        sMes = vMeses(Fecha.Month - 1)
        sAAAA = Fecha.Year

        Select Case Formato

            Case 1
                Return sDia & "   de   " & sMes & "   de   " & sAAAA

            Case 2
                Return Fecha.Day.ToString().PadLeft(2, "0") & "/" _
                & Fecha.Month.ToString().PadLeft(2, "0") & "/" _
                & Fecha.Year.ToString() _
                & " " _
                & Fecha.Hour.ToString().PadLeft(2, "0") & ":" _
                & Fecha.Minute.ToString().PadLeft(2, "0") & ":" _
                & Fecha.Second.ToString().PadLeft(2, "0")

        End Select

        Return sDia & " de " & sMes & " de " & sAAAA

    End Function

    ''' <summary>
    ''' Pasa el contenido de un fichero de Texto a una variable de tipo String
    ''' </summary>
    ''' <param name="Fichero">Cadena con el nombre de fichero que queremos tratar.</param>
    ''' <returns>Devuelve el tipo String con el contenido del fichero el fichero, si ha habido error devuelve una cadena vacía ""</returns>

    Public Shared Function FicheroTxtAString(ByVal Fichero As String) As String

        Dim FicheroPlano As TextReader, Cadena As String, Contenido As String

        Try

            FicheroPlano = File.OpenText(Fichero)
            Contenido = ""

            Cadena = FicheroPlano.ReadLine
            While Not Cadena Is Nothing
                Contenido += Cadena & vbCrLf
                Cadena = FicheroPlano.ReadLine
            End While

            FicheroPlano.Close()

            Return Contenido

        Catch SinFichero As Exception

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Función que lee el contenido de un registro devolviedo los valores de los distintos campos en una colección de Collections.Item.
    ''' </summary>
    ''' <param name="Conexion">Variable de tipo OleDbConnection que se utiliza para conectar a la BD.</param>
    ''' <param name="Clausula_FROM">Tablas a las que se realiza la consula.</param>
    ''' <param name="Clausula_WHERE">Condiciones del registro que vamos leer.</param>
    ''' <param name="sCampoAIncrementar">Cadena de texto con el nombre del campo que queremos contenga el valor incrementado.</param>
    ''' <param name="iIncremento">Valor a incrementar en el campo clave</param>
    ''' <param name="bGuardar">Booleano que nos indica si queremos realizar la modificación del valor.</param>
    ''' <param name="bSinMensajesError">Permite controlar que no se muestre mensajes de errores si tienes.</param>
    ''' <exception cref="Exception">No hay registro con la condición dada o no hay coneixón con la BD.</exception>
    ''' <returns>Colección de Collection con el nombre de los campos y el contenido del registro dado.</returns>

    Public Shared Function LeeRegistroDR(ByVal Conexion As OleDb.OleDbConnection, _
                                            ByVal Clausula_FROM As String, _
                                            ByVal Clausula_WHERE As String, _
                                            Optional ByVal sCampoAIncrementar As String = "", _
                                            Optional ByVal iIncremento As Integer = 0, _
                                            Optional ByVal bGuardar As Boolean = False, _
                                            Optional ByVal bSinMensajesError As Boolean = True) As Collection

        ' Variable que contendrá la colección con los datos a devolver
        Dim res As Collection, objDR As OleDb.OleDbDataReader

        ' Creamos el objeto comando que realizará la consulta al motor
        Dim Comando As OleDb.OleDbCommand

        Dim i As Integer

        Dim bDesconectar As Boolean

        Try

            res = New Collection

            If Conexion.State = ConnectionState.Closed Then
                bDesconectar = True
                Conexion.Open()
            End If

            ' creamos el comando SQL de selección
            If Not Trim(Clausula_WHERE) = "" Then
                Comando = New OleDb.OleDbCommand _
                    ("SELECT * FROM " & Clausula_FROM & " WHERE " & Clausula_WHERE & ";", Conexion)
            Else
                Comando = New OleDb.OleDbCommand _
                    ("SELECT * FROM " & Clausula_FROM & ";", Conexion)
            End If

            ' creamos el DataReader para leer el contenido del registro que queremos leer
            objDR = Comando.ExecuteReader()

            ' Leemos y guardamos el registro que ya hemos escogido.
            objDR.Read()

            For i = 0 To (objDR.FieldCount - 1)
                res.Add(objDR.Item(i) _
                       , objDR.GetName(i) _
                       , Nothing, Nothing)
            Next

            objDR.Close()

            Return res

        Catch err As Exception
            'error no controlado
            Throw New Exception(err.Message, err)
        Finally
            ' desconectamos de la base de datos para liberar recursos
            If Not IsNothing(objDR) AndAlso Not objDR.IsClosed Then objDR.Close()
            If bDesconectar Then Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Lee los datos de un fichero de texto con tabulación en campos de longitud variable.
    ''' </summary>
    ''' <param name="Tabla">Tabla que contiene los datos.</param>
    ''' <param name="Adaptador">Adaptador de Oledb necesaria para la actualización de los datos.</param>
    ''' <param name="RutaFichero">Fichero en modo lectura que contiene los datos de la consulta.</param>
    ''' <param name="CamposIndice">Array con los nombres de los campos para buscar el registro a actualizar.</param>
    ''' <param name="BusquedaIndice">Comparación previa a la búsqueda.</param>
    ''' <param name="Roman8">Tipo de transformación del fichero.</param>
    ''' <exception cref="Exception">Error no controlado o tipo de valor no permitido al establecer el valor de la enumeración.</exception>

    Public Shared Sub TxtATablaConIndices(ByVal Tabla As DataTable, _
                                          ByVal Adaptador As OleDbDataAdapter, _
                                          ByVal RutaFichero As String, _
                                          ByVal CamposIndice() As String, _
                                          ByVal BusquedaIndice As String, _
                                          Optional ByVal Roman8 As Boolean = False)

        Dim FicheroDatos As Integer, Renglon As String, Nombres_Campos() As String
        Dim i As Integer, l As Integer, h As Integer
        Dim PosicionCampos() As Integer, LongitudesIndices() As Integer
        Dim Campo As String
        Dim Longitud As String, TipoCampo As String
        Dim TotalLongitud As Integer
        Dim Num_Indice As Integer
        Dim Consulta As String
        Dim Fila_Tabla As DataRow
        Dim Indices() As DataRow
        Dim TiposIndice() As String

        Dim valor As String
        Dim año As Integer, mes As Integer, dia As Integer
        Dim hora As Integer, minuto As Integer, segundo As Integer
        Dim Fecha_Hora As DateTime

        Try

            ' Obtengo un identificador libre para abrir el fichero de texto
            FicheroDatos = FreeFile()

            TipoCampo = ""

            If Roman8 Then CharConverter("ROMAN8", "WINDOWS", RutaFichero, "")

            ' Abro el fichero de texto
            FileOpen(FicheroDatos, RutaFichero, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite, -1)
            Renglon = LineInput(FicheroDatos)

            ' Obtengo los nombres de los campos
            Nombres_Campos = Ttag(Renglon, "CAMPOS").ToString().Split(",")

            TotalLongitud = 0

            Fila_Tabla = Nothing

            Indices = Nothing

            PosicionCampos = Nothing
            LongitudesIndices = Nothing
            TiposIndice = Nothing

            Consulta = BusquedaIndice
            Num_Indice = 0

            'Establezco los indices para la tabla con respecto al fichero
            If Not IsNothing(CamposIndice) Then
                TotalLongitud = 0

                ReDim PosicionCampos(CamposIndice.Length - 1)
                ReDim LongitudesIndices(CamposIndice.Length - 1)
                ReDim TiposIndice(CamposIndice.Length - 1)

                For i = 0 To Nombres_Campos.Length - 1
                    Campo = Nombres_Campos(i).Split(":")(0)
                    If Not Campo.Trim() = "" Then
                        TipoCampo = Nombres_Campos(i).Split(":")(1).Split("(")(0)
                        Longitud = Nombres_Campos(i).Split(":")(1).Split("(")(1).Split(")")(0)
                        If Longitud.Contains(";") Then Longitud = Longitud.Split(";")(1)
                        l = Val(Longitud)
                        Select Case TipoCampo
                            Case "SYSTEM.STRING"
                                For h = 0 To CamposIndice.Length - 1
                                    If Campo.ToUpper() = CamposIndice(h).ToUpper() Then
                                        Num_Indice += 1
                                        TiposIndice(h) = TipoCampo
                                        PosicionCampos(h) = TotalLongitud
                                        LongitudesIndices(h) = l
                                        Exit For
                                    End If
                                Next
                                TotalLongitud = TotalLongitud + l

                            Case "SYSTEM.DOUBLE", _
                                 "SYSTEM.DECIMAL", _
                                 "SYSTEM.INT32", _
                                 "SYSTEM.INT16", _
                                 "SYSTEM.SINGLE"
                                For h = 0 To CamposIndice.Length - 1
                                    If Campo.ToUpper() = CamposIndice(h).ToUpper() Then
                                        Num_Indice += 1
                                        TiposIndice(h) = TipoCampo
                                        PosicionCampos(h) = TotalLongitud
                                        LongitudesIndices(h) = 25
                                        Exit For
                                    End If
                                Next
                                TotalLongitud = TotalLongitud + 25

                            Case "SYSTEM.DATETIME"
                                TotalLongitud = TotalLongitud + 19

                            Case "SYSTEM.BOOLEAN"
                                TotalLongitud = TotalLongitud + 1

                            Case "SYSTEM.BYTE[]"
                                'Se omiten por no estar soportados

                            Case Else
                                Throw New Exception("Tipo " & TipoCampo & " no soportado")
                        End Select
                        ' Comprobamos ya ha encontrado todos los indices
                        If Num_Indice = CamposIndice.Length Then Exit For
                    End If
                Next
            End If

            Do Until EOF(FicheroDatos)

                TotalLongitud = 0

                Renglon = LineInput(FicheroDatos)

                If Not IsNothing(CamposIndice) Then
                    ' Establecemos los indices para la búsqeda
                    Consulta = BusquedaIndice
                    For i = 0 To CamposIndice.Length - 1
                        valor = ""
                        Select Case TiposIndice(i)
                            Case "SYSTEM.STRING"
                                valor = "'" & Renglon.Substring(PosicionCampos(i), LongitudesIndices(i)).Trim() & "'"

                            Case "SYSTEM.DOUBLE", _
                                 "SYSTEM.DECIMAL", _
                                 "SYSTEM.INT32", _
                                 "SYSTEM.INT16", _
                                 "SYSTEM.SINGLE"
                                valor = Renglon.Substring(PosicionCampos(i), LongitudesIndices(i)).Trim()

                            Case Else
                                Throw New Exception("Tipo del índice " & TiposIndice(i) & " no soportado")
                        End Select
                        Consulta = Consulta.Replace("$" & CamposIndice(i), valor)
                    Next

                    ' Obtenemos la fila con los datos de la consulta
                    Indices = Tabla.Select(Consulta)
                    If Indices.Length > 0 Then
                        Fila_Tabla = Indices(0)
                    Else
                        ' Creamos un nueva fila con los datos del registro
                        Fila_Tabla = Tabla.NewRow()
                    End If
                Else
                    ' Creamos un nueva fila con los datos del registro
                    Fila_Tabla = Tabla.NewRow()
                End If

                ' Obtengo los datos por el número de campos establecidos
                For i = 0 To Nombres_Campos.Length - 1

                    If Not Nombres_Campos(i).Trim() = "" Then

                        Campo = Nombres_Campos(i).Split(":")(0)
                        TipoCampo = Nombres_Campos(i).Split(":")(1).Split("(")(0)
                        Longitud = Nombres_Campos(i).Split(":")(1).Split("(")(1).Split(")")(0)
                        If Longitud.Contains(";") Then Longitud = Longitud.Split(";")(1)
                        l = Val(Longitud)

                        Select Case TipoCampo
                            Case "SYSTEM.STRING"
                                If Tabla.Columns.Contains(Campo) Then
                                    Fila_Tabla.Item(Campo) = Renglon.Substring(TotalLongitud, l).Trim()
                                End If
                                TotalLongitud = TotalLongitud + l

                            Case "SYSTEM.DOUBLE", _
                                 "SYSTEM.DECIMAL", _
                                 "SYSTEM.INT32", _
                                 "SYSTEM.INT16", _
                                 "SYSTEM.SINGLE"
                                If Tabla.Columns.Contains(Campo) Then
                                    Fila_Tabla.Item(Campo) = Val(Renglon.Substring(TotalLongitud, 25).Trim())
                                End If
                                TotalLongitud = TotalLongitud + 25

                            Case "SYSTEM.DATETIME"
                                If Tabla.Columns.Contains(Campo) Then
                                    valor = Renglon.Substring(TotalLongitud, 19).Trim()
                                    If valor = "" Then
                                        Fila_Tabla.Item(Campo) = DBNull.Value
                                    Else
                                        dia = CInt(valor.Split("/")(0))
                                        mes = CInt(valor.Split("/")(1))
                                        año = CInt(valor.Split("/")(2).Split(" ")(0))
                                        hora = CInt(valor.Split(" ")(1).Split(":")(0))
                                        minuto = CInt(valor.Split(" ")(1).Split(":")(1))
                                        segundo = CInt(valor.Split(" ")(1).Split(":")(2))
                                        Fecha_Hora = New DateTime(año, mes, dia, hora, minuto, segundo)
                                        Fila_Tabla.Item(Campo) = Fecha_Hora
                                    End If
                                End If
                                TotalLongitud = TotalLongitud + 19

                            Case "SYSTEM.BOOLEAN"
                                If Tabla.Columns.Contains(Campo) Then
                                    Fila_Tabla.Item(Campo) = (Renglon.Substring(TotalLongitud, 1) = "V")
                                End If
                                TotalLongitud = TotalLongitud + 1

                            Case "SYSTEM.BYTE[]"
                                'Se omite por no estar soportados

                            Case Else
                                Throw New Exception("Tipo " & TipoCampo & " no soportado")
                        End Select

                    End If
                Next

                If IsNothing(Indices) Then
                    Tabla.Rows.Add(Fila_Tabla)
                ElseIf Indices.Length = 0 Then
                    Tabla.Rows.Add(Fila_Tabla)
                End If

            Loop

            TSUpdate(Adaptador, Tabla, 20000)
            FileClose(FicheroDatos)

        Catch err As Exception
            ' Error no controlado
            If FicheroDatos > 0 Then FileClose(FicheroDatos)
            Throw New Exception(err.Message, err)
        End Try

    End Sub
End Class
