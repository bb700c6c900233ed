Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Windows.Forms

''' <summary>
''' Drives one lookup window. It builds the SELECT from the four SQL parts, loads it into the
''' "Tabla" table, binds the grid and passes the chosen row's field back either to the dropdown
''' owner or through sValorRetorno.
''' </summary>
Public Class clVentana
    Private sNombreVentana As String
    Public frmVentana As Object ' El formulario donde está la ventana
    Public tdRejilla As TSRejilla ' La rejilla que contiene
    Public sSQLSelect As String ' Campos de la sentencia SELECT
    Public sSQLFrom As String ' FROM de la sentencia SELECT
    Public sSQLOrder As String ' ORDER BY de la sentencia SELECT
    Public sSQLWhere As String ' WHERE de la sentencia SELECT. Se utilizará para añadir mas condiciones al where al cargar la ventana
    Public sSQL As String ' SQL completa
    Private bdConexion As DbConnection
    Public adVentana As DbDataAdapter ' El adaptador que contendrá las filas
    Public dsDatosVentana As DataSet ' El dataset
    Private drVentana As DataRow, cmVentana As CurrencyManager, dvVentana As DataView ' La vista que requerimos
    Private sCampoRetorno As String ' Cuando se hace MoveFirst, dame el valor que contenga este campo. Si no se pasa, será la primera columna del dataview. Si se pasa una cadena vacia, no se hará MoveFirst y se dará valor de vacio a ValorDevuelto
    Private bTamanoColumnaAutomatico As Boolean ' Para saber si le damos a las columnas del tdRejilla la propiedad Autosize
    Private bEstiloVentanaDropDown As Boolean
    Public sValorRetorno As String ' El valor que retornará la ventana
    Private clcab As clCyveZo

    Public Property NombreVentana() As String
        Get
            Return sNombreVentana
        End Get
        Set(ByVal value As String)
            sNombreVentana = value
        End Set
    End Property

    Public Sub New(ByVal CyveZo As clCyveZo, ByVal Nombre_Ventana As String, _
                   ByVal Formulario_Ventana As Form, _
                   ByVal Conexion As DbConnection, ByVal SQLSelect As String, ByVal SQLFrom As String, _
                   ByVal SQLOrder As String, ByVal SQLWhere As String, ByVal CampoRetorno As String, _
                   Optional ByVal TamanoColumnaAutomatico As Boolean = True, _
                   Optional ByVal ControlTSDropDown As tsDropDown = Nothing)

        Dim c As Integer
        Dim fdd As C1.Win.C1Input.DropDownForm

        Try
            clcab = CyveZo
            bdConexion = Conexion
            frmVentana = Formulario_Ventana
            ' Only the direct base type is checked. A form that inherits DropDownForm through an
            ' intermediate class is treated as a plain dialog.
            bEstiloVentanaDropDown = (frmVentana.GetType.BaseType Is GetType(C1.Win.C1Input.DropDownForm))
            tdRejilla = frmVentana.tdrejilla
            tdRejilla.clCab = clcab
            sSQLSelect = SQLSelect
            sSQLFrom = SQLFrom
            sSQLOrder = SQLOrder
            sSQLWhere = SQLWhere
            sCampoRetorno = CampoRetorno
            NombreVentana = Nombre_Ventana
            bTamanoColumnaAutomatico = TamanoColumnaAutomatico

            ' El formulario
            AddHandler Formulario_Ventana.KeyPress, AddressOf Formulario_KeyPress
            AddHandler Formulario_Ventana.KeyDown, AddressOf Formulario_KeyDown

            ' La rejilla
            For c = 0 To Formulario_Ventana.Controls.Count - 1
                ' Only direct children of the form are walked, so a grid or button inside a panel
                ' gets no handler. Double-click on the grid and the Aceptar button both end in
                ' RetornaValor.
                If Formulario_Ventana.Controls.Item(c).GetType.ToString().ToUpper = "CYVEZO.TSREJILLA" Then
                    AddHandler Formulario_Ventana.Controls.Item(c).DoubleClick, AddressOf Rejilla_DoubleClick
                End If
                If Formulario_Ventana.Controls.Item(c).Name.ToUpper = "ACEPTAR" Then
                    AddHandler Formulario_Ventana.Controls.Item(c).Click, AddressOf Rejilla_DoubleClick
                End If
            Next c

            ' Si la ventana hereda de un DropDownForm:
            If bEstiloVentanaDropDown Then
                fdd = frmVentana
                ' Without an explicit dropdown, the control is looked up in clcab.colControles by
                ' the window name, so that name must be a key there.
                If Not IsNothing(ControlTSDropDown) Then ControlTSDropDown.DropDownForm = fdd Else clcab.colControles.Item(Nombre_Ventana).DropDownForm = fdd
                AddHandler fdd.Open, AddressOf fdd_Open
            End If

            ' Ponemos la clase clventana a la propiedad del mismo nombre del formulario
            Try
                ' Forms without a clven property are tolerated; the late-bound assignment fails
                ' and is ignored.
                frmVentana.clven = Me
            Catch ex As Exception

            End Try

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "clventana new")
        End Try
    End Sub

    Public Sub Abre_Ventana(ByVal CampoABuscar As String, ByVal ValorABuscar As String)
        Dim colum As C1.Win.C1TrueDBGrid.C1DataColumn, ncolumna As Integer
        Dim lValores As New List(Of String)
        Try
            dsDatosVentana = New DataSet
            ' Rows read after FillSchema may break keys or constraints taken from the schema; with
            ' this off, loading does not fail on them.
            dsDatosVentana.EnforceConstraints = False

            'PETICIÓN DE EVENTO
            frmVentana.tdRejilla.LanzaAntesSeleccionar(sSQLSelect, sSQLFrom, sSQLOrder, sSQLWhere, sCampoRetorno)

            Try
                ' Forms without a search box are tolerated.
                frmVentana.tbBusqueda.Text = ""
            Catch ex As Exception

            End Try

            ' Cleared so that a window closed with Escape does not hand back the previous choice.
            sValorRetorno = ""


            ' construimos la sentencia SELECT
            If Trim(sSQLWhere) <> "" Then

                If Trim(ValorABuscar) = "*" Or InStr(ValorABuscar, "*") = 0 Then
                    sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom & " WHERE " & sSQLWhere
                Else
                    ' Prefix case, e.g. "AB*": the condition is Mid(field,1,2) = @pv0 with @pv0 =
                    ' "AB".
                    If Numero_Caracteres(ValorABuscar, "*") = 1 And Mid(ValorABuscar, Len(Trim(ValorABuscar)), 1) = "*" Then
                        sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom & " WHERE " & sSQLWhere & _
                            " And Mid(" & CampoABuscar & ",1," & Str(Len(ValorABuscar) - 1) & ") = " & _
                        MarcaParametro(lValores, Mid(ValorABuscar, 1, Len(Trim(ValorABuscar)) - 1))
                    Else
                        sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom & " WHERE " & sSQLWhere & " And " & _
                            CampoABuscar & " like " & MarcaParametro(lValores, ValorABuscar)
                    End If
                End If

            Else
                If Trim(ValorABuscar) = "*" Or InStr(ValorABuscar, "*") = 0 Then
                    sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom
                Else
                    If Numero_Caracteres(ValorABuscar, "*") = 1 And Mid(ValorABuscar, Len(Trim(ValorABuscar)), 1) = "*" Then
                        sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom & " WHERE " & _
                            "Mid(" & CampoABuscar & ",1," & Str(Len(ValorABuscar) - 1) & ") = " & _
                        MarcaParametro(lValores, Mid(ValorABuscar, 1, Len(Trim(ValorABuscar)) - 1))
                    Else
                        sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom & " WHERE " & _
                            CampoABuscar & " like " & MarcaParametro(lValores, ValorABuscar)
                    End If
                End If
            End If

            If Trim(sSQLOrder) <> "" Then
                sSQL = sSQL & " ORDER BY " & sSQLOrder
            End If


            ' The list filled by MarcaParametro must be applied to this same command, or the @pv
            ' names in the text have no values.
            adVentana = NuevoAdaptador(sSQL, bdConexion)
            AsignaParametros(adVentana.SelectCommand, lValores)

            ' Pedimos campos adicionales
            ' Peticion de evento
            frmVentana.tdrejilla.LanzaAntesFillSchema(adVentana, dsDatosVentana)

            ' Rellenamos el schema usando TSFillSchema
            TSFillSchema(adVentana, dsDatosVentana, SchemaType.Mapped, "Tabla", 20000)

            ' Mandamos push evento
            frmVentana.tdrejilla.LanzaDespuesFillSchema(adVentana, dsDatosVentana)

            ' Rellenamos la tabla usando TSFill
            frmVentana.tdrejilla.LanzaAntesFill(adVentana, dsDatosVentana)
            TSFill(adVentana, dsDatosVentana, "Tabla", 20000)
            frmVentana.tdrejilla.LanzaDespuesFill(adVentana, dsDatosVentana)

            ' Asignamos datos a la tdRejilla
            frmVentana.tdRejilla.SetDataBinding(dsDatosVentana, "Tabla", Not bTamanoColumnaAutomatico)


            If bTamanoColumnaAutomatico Then
                For ncolumna = 0 To frmVentana.tdRejilla.Splits(0).DisplayColumns.Count - 1
                    frmVentana.tdRejilla.Splits(0).DisplayColumns(ncolumna).AutoSize()
                Next
            End If


            ' para saber con certeza que un cambio de datos ha sido sobre esta ventana
            For Each colum In frmVentana.tdrejilla.COLUMNS
                colum.FilterText = ""
            Next

            frmVentana.tdrejilla.col = 0 ' Poner el foco en la primera columna

            ' Ponemos a visible la ventana y nos olvidamos de ella
            If Not bEstiloVentanaDropDown Then
                ' ShowDialog blocks until RetornaValor or Escape closes the window. A dropdown
                ' form is already open through fdd_Open, so only a Down key is sent.
                frmVentana.ShowDialog()
            Else
                SendKeys.Send("{DOWN}")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Abre_Ventana")

        End Try

    End Sub

    Private Sub Formulario_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Down ' El cursor abajo
                    If frmVentana.activecontrol.name.ToString.ToUpper = "TBBUSQUEDA" Then
                        frmVentana.TDREJILLA.FOCUS()
                    End If

                Case Keys.Up ' El cursor arriba
                    If frmVentana.activecontrol.name.ToString.ToUpper = "TDREJILLA" Then
                        If tdRejilla.Row = 0 Then
                            frmVentana.tbbusqueda.focus()
                        End If
                    End If

            End Select

        Catch ex As Exception

        End Try

    End Sub

    Friend Sub Formulario_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Select Case e.KeyChar

            ' Backspace trims one character from the current column's filter. An empty filter is
            ' left alone, so Left is never asked for a negative length.
            Case ControlChars.Back ' Borrar
                If tdRejilla.FilterBar Then
                    With CType(frmVentana.tdrejilla, C1.Win.C1TrueDBGrid.C1TrueDBGrid)
                        If Len(.Splits(0).DisplayColumns(.Col).DataColumn.FilterText) > 0 Then
                            .Splits(0).DisplayColumns(.Col).DataColumn.FilterText = Left(.Splits(0).DisplayColumns(.Col).DataColumn.FilterText, Len(.Splits(0).DisplayColumns(.Col).DataColumn.FilterText) - 1)
                        End If
                    End With
                End If

            Case ControlChars.Tab ' Tabulador

            Case ControlChars.Cr ' Intro
                RetornaValor()

            Case ChrW(27) ' Escape
                If bEstiloVentanaDropDown Then
                    ' False on Escape and True on a chosen value. This tells the dropdown whether
                    ' to move the cursor on.
                    clcab.bMueveCursorDD = False
                    frmVentana.CLOSEDROPDOWN()
                Else
                    ' Cancel ends the dialog like Hide does, and gives the other forms back their
                    ' input (Mono leaves them disabled after a modal form is only hidden).
                    frmVentana.DialogResult = DialogResult.Cancel
                End If

            Case Else
                ' Each typed character extends the current column's filter. The operator is
                ' recomputed per character, so "like" applies only while a "*" is present.
                If tdRejilla.FilterBar Then
                    With CType(frmVentana.tdrejilla, C1.Win.C1TrueDBGrid.C1TrueDBGrid)
                        ' Va construyendo la búsqueda
                        .Splits(0).DisplayColumns(.Col).DataColumn.FilterText = .Splits(0).DisplayColumns(.Col).DataColumn.FilterText & e.KeyChar.ToString

                        ' Si un carácter es el (*) el filtro debe ser como (like "text*")
                        If InStr(.Splits(0).DisplayColumns(.Col).DataColumn.FilterText, "*") <> 0 Then
                            .Splits(0).DisplayColumns(.Col).DataColumn.FilterOperator = "like"
                        Else
                            .Splits(0).DisplayColumns(.Col).DataColumn.FilterOperator = ""
                        End If
                    End With
                End If
        End Select

    End Sub


    Private Sub Rejilla_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        RetornaValor()
    End Sub

    Public Sub RetornaValor()
        ' Pasamos el valor del campo sCampoRetorno a la variable pública Me.ValorRetorno, peticion de evento antes
        Try
            ' Si la columna de retorno de valor es una cadena vacia, el valor lo da el evento
            If sCampoRetorno = "" Then
                frmVentana.tdrejilla.LanzaRetornaValorManual(adVentana, tdRejilla.Columns, sValorRetorno)
                If bEstiloVentanaDropDown AndAlso frmVentana.ownercontrol.GetType() Is GetType(tsDropDown) Then
                    frmVentana.OwnerControl.Value = sValorRetorno
                    clcab.bMueveCursorDD = True ' para mover el cursor en el dropdown
                    frmVentana.CloseDropDown()
                Else
                    ' Rows are dropped before closing; Abre_Ventana builds a new DataSet on the
                    ' next open.
                    dsDatosVentana.Tables(0).Clear()
                    frmVentana.close()
                End If
                Exit Sub
            Else

                ' Sólo se cogen los valores que normalmente están en la rejilla
                sValorRetorno = tdRejilla.Columns(sCampoRetorno).Text

                If bEstiloVentanaDropDown Then
                    If frmVentana.ownercontrol.GetType() Is GetType(tsDropDown) Then
                        If frmVentana.ownercontrol.MostrarValorEspecial Then
                            clcab.bMueveCursorDD = True
                            frmVentana.ownercontrol.CorreEventoFormatoEspecial(sValorRetorno)
                            ' No se pueden meter valores REALES. Los valores a meter DEBEN aparecer en los items del combo
                            frmVentana.ownercontrol.ValorRealOculto = sValorRetorno
                            frmVentana.CloseDropDown()
                            ' Leaves before the plain Value assignment, so the owner gets the
                            ' value only as its hidden real value.
                            Exit Sub
                        End If
                    End If
                    frmVentana.OwnerControl.Value = sValorRetorno
                    clcab.bMueveCursorDD = True
                    frmVentana.CloseDropDown()
                Else
                    dsDatosVentana.Tables(0).Clear()
                    frmVentana.close()
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "RetornaValor")
        End Try

    End Sub

    Private Sub fdd_Open(ByVal sender As Object, ByVal e As EventArgs)
        ' Se le quita el filtrado a las columnas de la rejilla
        Dim colum As C1.Win.C1TrueDBGrid.C1DataColumn

        ' para saber con certeza que un cambio de datos ha sido sobre esta ventana
        For Each colum In frmVentana.tdrejilla.COLUMNS
            colum.FilterText = ""
        Next

        ' Administra la ventana
        Abre_Ventana(NombreVentana, "*")

    End Sub

    ''' <summary>
    ''' Rebuilds the query on the already loaded table. Without PorPalabras the whole text must
    ''' appear in any one of Campos. With it, every word must appear in at least one of Campos.
    ''' </summary>
    Public Sub Filtrar(ByVal Campos() As String, ByVal Busqueda As String, ByVal PorPalabras As Boolean)
        Dim sQuery As String,
            sCampo As String,
            sArrayPalabras() As String,
            sQueryPalabras As String,
            nPalabras As Integer,
            sCampoRecorrer As String,
            nCondiciones As Integer
        Dim lValores As New List(Of String)

        Try
            ' Abre_Ventana must have run first; dsDatosVentana, adVentana and the "Tabla" table
            ' are reused here.
            If dsDatosVentana.Tables.Count > 0 Then

                If Busqueda <> "" Then

                    ' construimos la sentencia SELECT
                    If Trim(sSQLWhere) <> "" Then
                        sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom & " WHERE " & sSQLWhere & " AND"
                    Else
                        sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom & " WHERE"
                    End If

                    '-Para añadir más campos a la cláusula WHERE que provendrán de búsquedas dentro de las columnas que se filtrarán
                    'siguiendo el patrón: "org_nombre like '%Busqueda%' or org_nombrecomercial like '%Busqueda%'"

                    sQuery = ""

                    If PorPalabras = False Then
                        For Each sCampo In Campos
                            sQuery = sQuery & " OR " & sCampo & " like " & MarcaParametro(lValores, "%" & Busqueda & "%")
                        Next
                        ' Substring(4) drops the leading " OR ". E.g. Campos {a,b} gives " (a like
                        ' @pv0 OR b like @pv1)". An empty Campos leaves sQuery empty, Substring
                        ' throws, and the MsgBox reports it.
                        sQuery = " (" & sQuery.Substring(4) & ")"
                        sSQL = sSQL & sQuery
                    Else
                        ' Filtros por palabras

                        ' 1. Separamos las palabras y hacemos consultas in-line:
                        sArrayPalabras = Busqueda.Split(" ")
                        sQueryPalabras = ""

                        ' Split(" ") yields empty entries for repeated spaces; these are skipped.
                        ' E.g. "ana  lopez" over {a,b} gives (a like @pv0 OR b like @pv1) and (a
                        ' like @pv2 OR b like @pv3).
                        For nPalabras = 0 To sArrayPalabras.Length - 1
                            If sArrayPalabras(nPalabras) <> "" Then
                                For Each sCampoRecorrer In Campos
                                    sQuery = sQuery & " OR " & sCampoRecorrer & " like " & MarcaParametro(lValores, "%" & sArrayPalabras(nPalabras) & "%")
                                Next

                                ' nCondiciones counts the non-empty words seen so far and starts
                                ' at 0, the default for a local Integer.
                                If nCondiciones = 0 Then
                                    sQueryPalabras = " (" & sQuery.Substring(4) & ")"
                                Else
                                    sQueryPalabras = sQueryPalabras & " and (" & sQuery.Substring(4) & ")"
                                End If
                                nCondiciones = nCondiciones + 1
                                ' Reset so the next word's group does not repeat this word's
                                ' conditions.
                                sQuery = ""
                            End If
                        Next
                        sSQL = sSQL & sQueryPalabras
                    End If

                Else
                    If Trim(sSQLWhere) <> "" Then
                        sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom & " WHERE " & sSQLWhere
                    Else
                        sSQL = "SELECT " & sSQLSelect & " FROM " & sSQLFrom
                    End If
                End If

                If Trim(sSQLOrder) <> "" Then sSQL = sSQL & " ORDER BY " & sSQLOrder

                ' Only the text changes on the existing adapter, so the parameters are rebuilt
                ' right after to match the new @pv names.
                adVentana.SelectCommand.CommandText = sSQL
                AsignaParametros(adVentana.SelectCommand, lValores)
                ' Rows are cleared but the table and its schema stay, so the grid binding made in
                ' Abre_Ventana still holds.
                dsDatosVentana.Tables("Tabla").Rows.Clear()
                ' Rellenamos de nuevo con TSFill()
                frmVentana.tdrejilla.LanzaAntesFill(adVentana, dsDatosVentana)
                TSFill(adVentana, dsDatosVentana, "Tabla", 20000)
                frmVentana.tdrejilla.LanzaDespuesFill(adVentana, dsDatosVentana)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error Filtrando")
        End Try
    End Sub

    Private Function EscapaCadenaSQL(ByVal Valor As String) As String
        ' Escapa las barras invertidas y las comillas de un valor que se pega en la sentencia SQL
        Return Replace(Replace(Replace(Valor, "\", "\\"), "'", "\'"), """", "\""")
    End Function

    Private Function MarcaParametro(ByVal Valores As List(Of String), ByVal Valor As String) As String
        ' Guarda el valor y devuelve el nombre del parámetro que lo representa en la sentencia SQL
        Valores.Add(Valor)
        Return "@pv" & (Valores.Count - 1).ToString()
    End Function

    Private Sub AsignaParametros(ByVal Comando As DbCommand, ByVal Valores As List(Of String))
        ' Sustituye los parámetros de búsqueda del comando por los valores indicados
        Dim p As DbParameter, n As Integer
        ' Walks backwards so RemoveAt does not shift entries not yet visited. Only "@pv"
        ' parameters are removed; any others on the command are kept.
        For n = Comando.Parameters.Count - 1 To 0 Step -1
            If Comando.Parameters(n).ParameterName.StartsWith("@pv") Then Comando.Parameters.RemoveAt(n)
        Next
        For n = 0 To Valores.Count - 1
            p = Comando.CreateParameter()
            p.ParameterName = "@pv" & n.ToString()
            p.Value = Valores(n)
            Comando.Parameters.Add(p)
        Next
    End Sub


End Class
