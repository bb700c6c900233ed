Imports System.IO
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports System.Net.Mail

Partial Public Class clFuncionesGenericas

	''''' <summary>
	''''' Crea y devuelve una tabla en memoria por un fichero de texto
	''''' </summary>
	''''' <param name="RutaFichero">Ruta del fichero en el disco que contiene la tabla necesaria.</param>
	''''' <param name="Roman8">Si es cierto, el fichero que se cargará estará codificado en Roman8;
	''''' si es falso o no se indica, el fichero se cargará en codificación Windows.</param>
	''''' <remarks>El fichero de texto que se cargará contendrá los nombres de los campos en la cabecera
	''''' que vienen identificados por un TAG que identifica los nombres de los campos (CAMPOS) y cada
	''''' campo viene precedido del nombre del campo (columna) mas su carácter de tipo y su tamaño.
	''''' Los datos van delimitdos en tamaños fijos sin ningún otro carácter separador.</remarks>
	Public Shared Function TxtATablaNueva( _
	  ByVal RutaFichero As String, _
	  Optional ByVal Roman8 As Boolean = False _
	  ) As DataTable
		Dim auxLong As Integer
		Dim numFichero As Integer
		Dim auxFecha As DateTime
		Dim auxRowNueva As DataRow
		Dim auxRowExiste() As DataRow
		Dim auxDia, auxMes, auxAnio, auxHora, auxMinuto, auxSegundos As Integer
		Dim auxPosicion As Integer
		Dim huecosTAG, linea, tipoCampo, fechaTexto As String
		Dim auxCampos, vectorAux() As String
		Dim tablaNueva As DataTable
		Dim nombreCampo As String

		Try

			numFichero = FreeFile()
			tipoCampo = ""

			If Roman8 Then
				CharConverter("ROMAN8", "WINDOWS", RutaFichero, "")
			End If

			' LockReadWrite keeps other processes from reading or writing the file while it is
			' open.
			FileOpen(numFichero, RutaFichero, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)

			'Leemos la cabecera del fichero
			linea = LineInput(numFichero)
			auxCampos = Ttag(linea, "CAMPOS").ToString
			vectorAux = auxCampos.Split(",")

			auxPosicion = 0
			auxRowNueva = Nothing
			auxRowExiste = Nothing
			tablaNueva = New DataTable()
			Dim columnaNueva As DataColumn = Nothing

			'Identificamos los campos del registro
			For k As Integer = 0 To vectorAux.Length - 1
				nombreCampo = vectorAux(k).Split(":")(0)
				' Entries with an empty name, such as after a trailing comma, are skipped; any
				' other entry must have the form NAME:TYPE(width), or the Split indexing throws.
				If nombreCampo.Trim() <> "" Then

					tipoCampo = vectorAux(k).Split(":")(1).Split("(")(0)

					' Width is the text between "(" and ")"; in the form "(a;b)" only b is used.
					' Val gives 0 for non-numeric text, so a bad width yields empty strings.
					huecosTAG = vectorAux(k).Split(":")(1).Split("(")(1)
					huecosTAG = huecosTAG.Split(")")(0)
					If huecosTAG.Contains(";") Then
						huecosTAG = huecosTAG.Split(";")(1)
					End If
					auxLong = Val(huecosTAG)

					columnaNueva = New DataColumn(nombreCampo)

					'Extraemos el tipo de dato gracias al campo Typo
					Select Case tipoCampo
						Case "SYSTEM.STRING"
							columnaNueva.DataType = GetType(String)
							columnaNueva.MaxLength = auxLong
							auxPosicion += auxLong

						Case "SYSTEM.DOUBLE"
							columnaNueva.DataType = GetType(Double)
							auxPosicion += 25

						Case "SYSTEM.DECIMAL"
							columnaNueva.DataType = GetType(Decimal)
							auxPosicion += 25

						Case "SYSTEM.INT32"
							columnaNueva.DataType = GetType(Integer)
							auxPosicion += 25

						Case "SYSTEM.INT16"
							columnaNueva.DataType = GetType(Int16)
							auxPosicion += 25

						Case "SYSTEM.SINGLE"
							columnaNueva.DataType = GetType(Single)
							auxPosicion += 25

						Case "SYSTEM.DATETIME"
							columnaNueva.DataType = GetType(Date)
							auxPosicion += 19

						Case "SYSTEM.BOOLEAN"
							columnaNueva.DataType = GetType(Boolean)
							auxPosicion += 1

						Case "SYSTEM.BYTE[]"

						Case Else
							Throw New Exception("Tipo " + tipoCampo + " no soportado")
					End Select

					' A repeated field name makes Columns.Add throw.
					tablaNueva.Columns.Add(columnaNueva)
				End If
			Next


			Do Until EOF(numFichero)

				'Inicializamos el puntero al inicio de fila de datos
				auxPosicion = 0

				'Cogemos el Filename y lo vamos recortando de tamaño
				linea = LineInput(numFichero)

				auxRowNueva = tablaNueva.NewRow()

				'Recorremos todas las columnas contenidas con el tag
				For i As Integer = 0 To vectorAux.Length - 1

					If vectorAux(i).Trim() <> "" Then
						'Cargamos el OLEType si el tipo es int o string
						nombreCampo = vectorAux(i).Split(":")(0)
						tipoCampo = vectorAux(i).Split(":")(1).Split("(")(0)

						huecosTAG = vectorAux(i).Split(":")(1).Split("(")(1)
						huecosTAG = huecosTAG.Split(")")(0)
						If huecosTAG.Contains(";") Then
							huecosTAG = huecosTAG.Split(";")(1)
						End If
						auxLong = Val(huecosTAG)
						Select Case tipoCampo
							Case "SYSTEM.STRING"
								If tablaNueva.Columns.Contains(nombreCampo) Then
									' Substring throws if the line is shorter than the declared
									' layout, so every data line must be padded to full width.
									auxRowNueva.Item(nombreCampo) = linea.Substring(auxPosicion, auxLong).Trim
								End If
								auxPosicion += auxLong

							Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE"
								If tablaNueva.Columns.Contains(nombreCampo) Then
									' Val reads "." as the decimal point in any culture and stops
									' at the first invalid character; a blank field stores 0, not
									' DBNull.
									auxRowNueva.Item(nombreCampo) = Val(linea.Substring(auxPosicion, 25).Trim())
								End If
								auxPosicion += 25

							Case "SYSTEM.DATETIME"
								If tablaNueva.Columns.Contains(nombreCampo) Then
									fechaTexto = linea.Substring(auxPosicion, 19).Trim()
									If fechaTexto = "" Then
										auxRowNueva.Item(nombreCampo) = DBNull.Value
									Else
										' Fixed positions: day 0-1, month 3-4, year 6-9, hour
										' 11-12, minute 14-15, second 17-18; separator characters
										' are not checked. Non-digits or out-of-range values
										' throw.
										auxDia = fechaTexto.Substring(0, 2)
										auxMes = fechaTexto.Substring(3, 2)
										auxAnio = fechaTexto.Substring(6, 4)
										auxHora = fechaTexto.Substring(11, 2)
										auxMinuto = fechaTexto.Substring(14, 2)
										auxSegundos = fechaTexto.Substring(17, 2)
										auxFecha = New Date(auxAnio, auxMes, auxDia, auxHora, auxMinuto, auxSegundos)
										auxRowNueva.Item(nombreCampo) = auxFecha
									End If
								End If
								auxPosicion += 19

							Case "SYSTEM.BOOLEAN"
								If tablaNueva.Columns.Contains(nombreCampo) Then
									' Only an uppercase "V" is True; any other character is False.
									auxRowNueva.Item(nombreCampo) = (linea.Substring(auxPosicion, 1) = "V")
								End If
								auxPosicion += 1

							Case "SYSTEM.BYTE[]"

							Case Else
								Throw New Exception("Tipo " + tipoCampo + " no soportado")
						End Select

					End If
				Next i

				'Almacenamos el registro leido
				tablaNueva.Rows.Add(auxRowNueva)

			Loop

			FileClose(numFichero)

			Return tablaNueva
		Catch ex As Exception
			' The original exception survives only as InnerException; callers see a plain
			' Exception with the same message. The file is closed first.
			If numFichero > 0 Then FileClose(numFichero)
			Throw New Exception(ex.Message, ex)
		End Try
	End Function

	''' <summary>
	''' Reads the same fixed-width layout as TxtATablaNueva into an existing Tabla. With
	''' CamposIndice, each line updates the matching row or adds a new one; without it, every line
	''' is added. All changes go through Adaptador once, at the end.
	''' </summary>
	Public Shared Sub TxtATabla(ByVal Tabla As DataTable, _
															ByVal Adaptador As OleDbDataAdapter, _
															ByVal RutaFichero As String, _
															Optional ByVal CamposIndice() As String = Nothing, _
															Optional ByVal Roman8 As Boolean = False)
		Dim auxLong, contador As Integer
		Dim auxFecha As DateTime
		Dim auxRowNueva As DataRow
		Dim auxRowExiste() As DataRow
		Dim auxDia, auxMes, auxAnio, auxHora, auxMinuto, auxSegundos As Integer
		Dim auxPosicion As Integer
		Dim huecosTAG, linea, tipoCampo, fechaTexto As String
		Dim select_contador As Integer
		Dim auxCampos, vectorAux() As String
		Dim fichero As Integer
		Dim nombreCampo, Where As String
		Dim vectorTiposCampo() As String
		Dim vectorHuecos(), vectorPosicionInicial() As Integer

		Try

			fichero = FreeFile()

			tipoCampo = ""

			If Roman8 Then
				CharConverter("ROMAN8", "WINDOWS", RutaFichero, "")
			End If

			FileOpen(fichero, RutaFichero, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)

			'Leemos la cabecera del fichero
			linea = LineInput(fichero)
			auxCampos = Ttag(linea, "CAMPOS").ToString
			vectorAux = auxCampos.Split(",")

			auxPosicion = 0
			auxRowNueva = Nothing
			auxRowExiste = Nothing

			vectorPosicionInicial = Nothing
			vectorHuecos = Nothing
			vectorTiposCampo = Nothing

			'Vamos a realizar un select de las posiciones where del propio tag
			Where = ""
			contador = 0
			If Not IsNothing(CamposIndice) Then

				auxPosicion = 0

				ReDim vectorPosicionInicial(CamposIndice.Length - 1)
				ReDim vectorHuecos(CamposIndice.Length - 1)
				ReDim vectorTiposCampo(CamposIndice.Length - 1)

				'Identificamos los campos del registro
				For k As Integer = 0 To vectorAux.Length - 1
					nombreCampo = vectorAux(k).Split(":")(0)
					If nombreCampo.Trim() <> "" Then
						tipoCampo = vectorAux(k).Split(":")(1).Split("(")(0)

						huecosTAG = vectorAux(k).Split(":")(1).Split("(")(1)
						huecosTAG = huecosTAG.Split(")")(0)
						If huecosTAG.Contains(";") Then
							huecosTAG = huecosTAG.Split(";")(1)
						End If
						auxLong = Val(huecosTAG)

						'Extraemos el tipo de dato gracias al campo Typo
						Select Case tipoCampo
							Case "SYSTEM.STRING"
								For i As Integer = 0 To CamposIndice.Length - 1
									If nombreCampo.ToUpper = CamposIndice(i).ToUpper Then
										contador += 1
										vectorTiposCampo(contador - 1) = tipoCampo
										vectorPosicionInicial(contador - 1) = auxPosicion
										vectorHuecos(contador - 1) = auxLong
										Exit For
									End If
								Next
								auxPosicion += auxLong

							Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE"
								For i As Integer = 0 To CamposIndice.Length - 1
									If nombreCampo.ToUpper = CamposIndice(i).ToUpper Then
										contador += 1
										vectorTiposCampo(contador - 1) = tipoCampo
										vectorPosicionInicial(contador - 1) = auxPosicion
										vectorHuecos(contador - 1) = 25
										Exit For
									End If
								Next
								auxPosicion += 25

							Case "SYSTEM.DATETIME"
								auxPosicion += 19

							Case "SYSTEM.BOOLEAN"
								auxPosicion += 1

							Case "SYSTEM.BYTE[]"

							Case Else
								Throw New Exception("Tipo " + tipoCampo + " no soportado")
						End Select
						' Stops reading the header once every key is found; fields after the last
						' key do not affect key positions.
						If contador = CamposIndice.Length Then
							Exit For
						End If
					End If
				Next
			End If

			Do Until EOF(fichero)

				'Inicializamos el puntero al inicio de fila de datos
				auxPosicion = 0

				'Cogemos el Filename y lo vamos recortando de tamaño
				linea = LineInput(fichero)

				If Not IsNothing(CamposIndice) Then

					Where = ""

					' Key slots are filled in header order, but here each slot is paired with the
					' CamposIndice entry at the same index, so CamposIndice must list the keys in
					' the order they appear in the header. A key not found in the header, or a
					' date or boolean key, leaves its slot empty and Case Else throws.
					For select_contador = 0 To CamposIndice.Length - 1
						Select Case vectorTiposCampo(select_contador)
							Case "SYSTEM.STRING"
								If Where.Trim = "" Then
									' Single quotes are doubled so the value stays a valid literal
									' in the Select filter.
									Where = CamposIndice(select_contador) + "='" + linea.Substring(vectorPosicionInicial(select_contador), vectorHuecos(select_contador)).Trim.Replace("'", "''") + "'"
								Else
									Where += " AND " + CamposIndice(select_contador) + "='" + linea.Substring(vectorPosicionInicial(select_contador), vectorHuecos(select_contador)).Trim.Replace("'", "''") + "'"
								End If
							Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE"
								If Where.Trim = "" Then
									' Numeric keys go into the filter as raw text, so a blank key
									' field gives an incomplete expression and Select throws.
									Where = CamposIndice(select_contador) + "=" + linea.Substring(vectorPosicionInicial(select_contador), vectorHuecos(select_contador)).Trim
								Else
									Where += " AND " + CamposIndice(select_contador) + "=" + linea.Substring(vectorPosicionInicial(select_contador), vectorHuecos(select_contador)).Trim
								End If
							Case Else
								Throw New Exception("Tipo del índice " + vectorTiposCampo(select_contador) + " no soportado")
						End Select

						' The select runs again after each key, so only the one after the last
						' key, with the full AND filter, decides the row. If several rows match,
						' the first is updated in place; otherwise a new row is built.
						auxRowExiste = Tabla.Select(Where)

						'Si existe fila cargamos la primera
						If auxRowExiste.Length > 0 Then
							auxRowNueva = auxRowExiste(0)
						Else
							auxRowNueva = Tabla.NewRow()
						End If
					Next

				Else
					auxRowNueva = Tabla.NewRow()
				End If


				'Ya hemos obtenido la columna a actualizar o insertar
				'Recorremos todas las columnas contenidas con el tag
				For i As Integer = 0 To vectorAux.Length - 1

					If vectorAux(i).Trim() <> "" Then
						'Cargamos el OLEType si el tipo es int o string
						nombreCampo = vectorAux(i).Split(":")(0)
						tipoCampo = vectorAux(i).Split(":")(1).Split("(")(0)

						huecosTAG = vectorAux(i).Split(":")(1).Split("(")(1)
						huecosTAG = huecosTAG.Split(")")(0)
						If huecosTAG.Contains(";") Then
							huecosTAG = huecosTAG.Split(";")(1)
						End If
						auxLong = Val(huecosTAG)
						Select Case tipoCampo
							Case "SYSTEM.STRING"
								If Tabla.Columns.Contains(nombreCampo) Then
									auxRowNueva.Item(nombreCampo) = linea.Substring(auxPosicion, auxLong).Trim
								End If
								auxPosicion += auxLong

							Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE"
								If Tabla.Columns.Contains(nombreCampo) Then
									auxRowNueva.Item(nombreCampo) = Val(linea.Substring(auxPosicion, 25).Trim())
								End If
								auxPosicion += 25

							Case "SYSTEM.DATETIME"
								If Tabla.Columns.Contains(nombreCampo) Then
									fechaTexto = linea.Substring(auxPosicion, 19).Trim().Replace("-", "/")
									If fechaTexto = "" Then
										auxRowNueva.Item(nombreCampo) = DBNull.Value
									Else
										auxDia = fechaTexto.Substring(0, 2)
										auxMes = fechaTexto.Substring(3, 2)
										auxAnio = fechaTexto.Substring(6, 4)
										auxHora = fechaTexto.Substring(11, 2)
										auxMinuto = fechaTexto.Substring(14, 2)
										auxSegundos = fechaTexto.Substring(17, 2)
										auxFecha = New Date(auxAnio, auxMes, auxDia, auxHora, auxMinuto, auxSegundos)
										auxRowNueva.Item(nombreCampo) = auxFecha
									End If
								End If
								auxPosicion += 19

							Case "SYSTEM.BOOLEAN"
								If Tabla.Columns.Contains(nombreCampo) Then
									auxRowNueva.Item(nombreCampo) = (linea.Substring(auxPosicion, 1) = "V")
								End If
								auxPosicion += 1

							Case "SYSTEM.BYTE[]"

							Case Else
								Throw New Exception("Tipo " + tipoCampo + " no soportado")
						End Select

					End If
				Next i

				'Almacenamos el registro leido
				If IsNothing(auxRowExiste) Then
					Tabla.Rows.Add(auxRowNueva)
				ElseIf auxRowExiste.Length = 0 Then
					Tabla.Rows.Add(auxRowNueva)
				End If

			Loop

			' Nothing reaches the database before this call; an error while reading leaves Tabla
			' changed only in memory.
			Call TSUpdate(Adaptador, Tabla, 20000)

			FileClose(fichero)

		Catch ex As Exception
			If fichero > 0 Then FileClose(fichero)
			Throw New Exception(ex.Message, ex)
		End Try
	End Sub


	''''' <summary>
	''''' Proporciona una lista de ficheros de un directorio ordenados por fecha
	''''' </summary>
	''''' <param name="Directorio">Directorio en el que se buscan los ficheros</param>
	''''' <param name="searchPattern">Máscara que deben cumplir los ficheros para ser mostrada en la lista</param>
	''''' <returns>Una lista con los nombres de los ficheros ordenados por fecha</returns>
	Public Shared Function ListaFicherosPorFecha( _
	  ByVal Directorio As String, _
	  ByVal searchPattern As String _
	) As ArrayList
		Dim Fecha, Fichero As String
		Dim listaArchivos, auxListaFicherosPorFecha As ArrayList
		Dim lista() As String

		listaArchivos = New ArrayList

		auxListaFicherosPorFecha = New ArrayList

		Try
			listaArchivos.Clear()

			'Cargamos el array de archivos
			lista = Directory.GetFiles(Directorio, searchPattern)
			For Each Fichero In lista
				Fecha = File.GetLastWriteTime(Fichero).ToFileTime

				listaArchivos.Add(Fecha.ToString + "|" + Fichero)
			Next


			' This is a text sort. ToFileTime values of present-day timestamps all have 18 digits
			' (around 1.3e17), so text order matches time order, oldest first; equal times fall
			' back to path order.
			listaArchivos.Sort()


			auxListaFicherosPorFecha.Clear()
			For idx As Integer = 0 To listaArchivos.Count - 1
				' Windows paths cannot contain "|", so the second piece is the whole path.
				Fichero = listaArchivos(idx).ToString.Split("|")(1)
				auxListaFicherosPorFecha.Add(Fichero)
			Next

			Return auxListaFicherosPorFecha

		Catch ex As Exception

			Throw New Exception(ex.Message, ex)
		End Try

	End Function


	''''' <summary>
	''''' Devuelve el mes de la feca indicada en castellano
	''''' </summary>
	''''' <param name="Fecha">Fecha de la que se obtiene el mes en castellano</param>
	''''' <returns>El mes de la fecha indicada en castellano</returns>
	Public Shared Function MesEnCastellano(ByVal Fecha As Date) As String

		Dim Meses(11) As String

		Meses(0) = "Enero"
		Meses(1) = "Febrero"
		Meses(2) = "Marzo"
		Meses(3) = "Abril"
		Meses(4) = "Mayo"
		Meses(5) = "Junio"
		Meses(6) = "Julio"
		Meses(7) = "Agosto"
		Meses(8) = "Septiembre"
		Meses(9) = "Octubre"
		Meses(10) = "Noviembre"
		Meses(11) = "Diciembre"

		' Month is 1 to 12, so the index runs from 0 to 11.
		Return Meses(Fecha.Month - 1)

	End Function

	''''' <summary>
	''''' Devuelve una cadena de caracteres con la codificación de Jalberen
	''''' </summary>
	''''' <param name="CadenaACod">Cadena que se va a convertir con el algortimo de Jalberen</param>
	''''' <returns>La cadena codificada con el algoritmo Jalberen</returns>
	Public Shared Function CodJalberen(ByVal CadenaACod As String) As String

		Dim SumaCodigos As Long
		Dim Posicion As Integer
		Dim StrCod As String

		For Posicion = 1 To Len(CadenaACod)
			SumaCodigos = SumaCodigos + Asc(Mid(CadenaACod, Posicion, 1))
		Next

		' Sums the character codes (Asc uses the ANSI code page), then keeps six decimals of the
		' fraction of Sqrt(sum/13)*100. For "AB": 65+66=131, Sqrt(131/13)*100 = 317.4416966...,
		' giving "441696". The result has up to six digits with no leading zeros; an empty string
		' gives "0".
		StrCod = Math.Sqrt((SumaCodigos / 13)) * 100

		StrCod = Int((StrCod - Int(StrCod)) * 1000000.0)

		Return StrCod

	End Function

	''''' <summary>
	''''' Rellena un DataSet con el esquema de una tabla
	''''' </summary>
	''''' <param name="Adaptador">Adaptador con el Esquema que se va a rellenar.</param>
	''''' <param name="Datos">DataSet en el que se va a meter el esquema</param>
	''''' <param name="TipoEsquema">Definición del tipo de Esquema que se va a leer</param>
	''''' <param name="NombreTabla">Nombre de la tabla que va a contener el Esquema</param>
	''''' <remarks>Necesita obligatorio que Adaptador venga relleno previamente
	''''' con su SelectCommand</remarks>
	Public Shared Sub TSFillSchema( _
	  ByVal Adaptador As DbDataAdapter, _
	  ByVal Datos As DataSet, _
	  ByVal TipoEsquema As SchemaType, _
	  ByVal NombreTabla As String, _
		Optional ByVal MiliSegundosReintentos As Int32 = 20000 _
	)
		Dim auxAdaptadorOleDb As OleDbDataAdapter
		Dim auxAdaptadorMySQL As MySql.Data.MySqlClient.MySqlDataAdapter

		' Compares the exact runtime type, so a class derived from either adapter falls to the
		' Else and throws.
		If Adaptador.GetType() Is GetType(OleDbDataAdapter) Then

			auxAdaptadorOleDb = CType(Adaptador, OleDbDataAdapter)

			' The cast makes this call bind to the OleDbDataAdapter overload instead of calling
			' this method again.
			Call TSFillSchema( _
					auxAdaptadorOleDb, _
					Datos, _
					TipoEsquema, _
					NombreTabla, _
					MiliSegundosReintentos)

		ElseIf Adaptador.GetType Is GetType(MySql.Data.MySqlClient.MySqlDataAdapter) Then

			auxAdaptadorMySQL = CType(Adaptador, MySql.Data.MySqlClient.MySqlDataAdapter)

			Call TSFillSchemaMySQL( _
					auxAdaptadorMySQL, _
					Datos, _
					TipoEsquema, _
					NombreTabla, _
					2500)

		Else
			Throw New Exception("Tipo no soportado.")
		End If

	End Sub

End Class
