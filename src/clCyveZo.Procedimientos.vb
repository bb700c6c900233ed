Imports System.Data.Common
Imports MySql.Data.MySqlClient
Imports C1.Win.C1Command
Imports C1.Win.C1TrueDBGrid
Imports C1.Win.C1Input

Partial Public Class clCyveZo


    'Variables públicas

    'Variables privadas

    Public Delegate Sub AntesAlmacenarSiguienteEspecialEventHandler()
    ''' <summary>
    ''' Like every delegate in this group, this one types an event of the class; a ByRef parameter
    ''' lets a handler write a value back to the code that raises the event.
    ''' </summary>
    Public Delegate Sub AntesAlmacenarSiguienteSerieEventHandler()
    ''' <summary>
    ''' Cancelar is ByRef, so a handler can set it to ask the raising code to stop, and Simulacion
    ''' tells the handler which kind of run is in progress.
    ''' </summary>
    Public Delegate Sub AntesDeAlmacenarCabeceraEventHandler(ByRef Cancelar As Boolean, ByVal Simulacion As Boolean)
    Public Delegate Sub AntesDeAlmacenarLineasEventHandler(ByRef Tabla As DataTable, ByVal Simulacion As Boolean)
    Public Delegate Sub AntesDeComprobarObligatoriosEventHandler(ByRef Cancelar As Boolean, ByVal Simulacion As Boolean)
    Public Delegate Sub AntesDeEliminarEventHandler(ByRef Cancelar As Boolean)
    Public Delegate Sub AntesFPulsadoEventHandler(ByVal Tecla As String)
    Public Delegate Sub AntesValidarControlEventHandler(ByVal Sender As Object, ByRef Cancelar As Boolean)
    Public Delegate Sub DespuesAsignarValorEventHandler(ByVal sender As Object)
    Public Delegate Sub DespuesDeAlmacenarCabeceraEventHandler(ByVal simulacion As Boolean)
    Public Delegate Sub DespuesDeAlmacenarEventHandler(ByRef Salir As Boolean, ByVal Simulacion As Boolean)
    Public Delegate Sub DespuesDeAlmacenarLineasEventHandler(ByRef Tabla As DataTable, ByVal Simulacion As Boolean)
    Public Delegate Sub DespuesFPulsadoEventHandler(ByVal Tecla As String)
    Public Delegate Sub EstadoCambiadoEventHandler()
    Public Delegate Sub InicializaVentanasEventHandler(ByVal Campo As String)
    ''' <summary>
    ''' Nuevo raises this event after moving focus to the special numbering field, and the handler
    ''' is left to fill in the new number.
    ''' </summary>
    Public Delegate Sub NuevoSiguienteEspecialEventHandler()
    ''' <summary>
    ''' Nuevo passes the series code the user picked in the series window, before it reads that
    ''' series' counter.
    ''' </summary>
    Public Delegate Sub NuevoSiguienteSerieEventHandler(ByVal Serie As String)
    ''' <summary>
    ''' Nuevo passes its own prefix variable, which starts empty, and puts whatever the handler
    ''' leaves in it, trimmed, before the separator.
    ''' </summary>
    Public Delegate Sub PrefijoSiguienteEspecialEventHandler(ByRef Prefijo As String)
    Public Delegate Sub SeleccionEspecialEventHandler(ByVal sender As Object, ByRef ClausulaSQL As String)
    Public Delegate Sub TextChangedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)

#Region "Procedimientos y Funciones privados"

    ''' <summary>
    ''' Recursively visits each child of ControlPadre, depth first, so nested controls are processed
    ''' before their container. Controls with an IND tag go into the order arrays at position
    ''' iNumeroControles, a class field. The inc, iNp and iNumeroControlesEnlazados parameters are
    ''' only passed on to the recursive calls. Each call also wires up events for function keys,
    ''' drop-downs and line grids.
    ''' </summary>
    Public Sub RecorreControlesHijos(ByVal Formulario As Object, _
                                     ByVal ControlPadre As Control, _
                                     ByRef matdOrden() As Double, _
                                     ByRef matcNombres() As Object, _
                                     ByRef inc As Integer, _
                                     ByRef iNp As Integer, _
                                     ByRef iNumeroControlesEnlazados As Integer)
        'Búsqueda recursiva de controles y ordenación de controles hijos del control padre
        'Se deben ordenar tomándolos desde el tag "IND:n.nn"
        Try
            ' A failure anywhere in the walk is shown in a message box and not rethrown, so the
            ' rest of this parent's children are skipped while outer levels carry on.
            Dim i As Integer
            Dim j As Integer = 0
            Dim TipoControl As String
            Dim tbBarra As ToolBar
            Dim k As Integer
            ' UBound throws while the array has never been dimensioned, so j stays 0 on the first
            ' call.
            Try
                j = UBound(matdOrden)
            Catch ex As Exception

            End Try
            ' Each level grows both arrays by its own child count, so there is always at least one
            ' free slot per control visited.
            ReDim Preserve matdOrden(j + ControlPadre.Controls.Count)
            ReDim Preserve matcNombres(j + ControlPadre.Controls.Count)
            For i = 0 To ControlPadre.Controls.Count - 1

                If ControlPadre.Controls(i).HasChildren Then
                    RecorreControlesHijos(Formulario, ControlPadre.Controls(i), matdOrden, matcNombres, inc, iNp, iNumeroControlesEnlazados)
                End If


                'Seleccionamos del tag del control la propiedad IND si está establecida
                If ControlPadre.Controls(i).GetType.Name.ToUpper = "TSDROPDOWN" Then
                    ' A drop-down with a linked column becomes the cell editor of that column in
                    ' its own grid.
                    Dim dd As tsDropDown = CType(ControlPadre.Controls(i), tsDropDown)

                    AddHandler dd.DropDownClosed, New EventHandler(AddressOf tsDD_DropDownClosed)
                    If dd.ColumnaEnlazada <> "" Then
                        dd.Rejilla.Columns.Item(dd.ColumnaEnlazada).Editor = dd
                    End If
                End If

                ' When several controls carry CIN, the last one visited sets the index field.
                If Ttag(ControlPadre.Controls(i).Tag, "CIN") <> "" Then
                    'Es campo índice de la tabla cabecera !!!
                    sCampoIndice = Ttag(ControlPadre.Controls(i).Tag, "NBD")
                End If

                If ControlPadre.Controls(i).Name = "Estado" Then ctrlEstado = ControlPadre.Controls(i)

                If Ttag(ControlPadre.Controls(i).Tag, "FUN") <> "" Then
                    TipoControl = ControlPadre.Controls(i).GetType.ToString

                    ' Buttons are added to colTeclasFuncion under their FUN tag, else their NOM
                    ' tag, else "NODEFINIDO-" plus their position. A duplicate key makes
                    ' Collection.Add throw, which ends this level of the walk.
                    If TipoControl = "System.Windows.Forms.ToolBar" Then
                        'Establecemos ahora las funciones de tecla de los subitems de la toolbar
                        'Usaremos la colección totalmente volcada del formulario primero

                        'Ahora los subitems y la colección final
                        tbBarra = CType(ControlPadre.Controls(i), Windows.Forms.ToolBar)
                        AddHandler tbBarra.ButtonClick, New ToolBarButtonClickEventHandler(AddressOf tlbF_Click)
                        For k = 0 To tbBarra.Buttons.Count - 1
                            If Ttag(tbBarra.Buttons.Item(k).Tag, "FUN") <> "" Then
                                colTeclasFuncion.Add(tbBarra.Buttons(k), Ttag(tbBarra.Buttons.Item(k).Tag, "FUN"))
                            ElseIf Ttag(tbBarra.Buttons.Item(k).Tag, "NOM") <> "" Then
                                colTeclasFuncion.Add(tbBarra.Buttons(k), Ttag(tbBarra.Buttons.Item(k).Tag, "NOM"))
                            Else
                                colTeclasFuncion.Add(tbBarra.Buttons(k), "NODEFINIDO-" + Trim(k.ToString))
                            End If
                        Next

                    Else
                        'Controlamos sus eventos de ejecución
                        Dim bF As TsBoton = CType(ControlPadre.Controls(i), TsBoton)
                        AddHandler bF.BotonClick, New TsBoton.BotonClickEventHandler(AddressOf Me.bF_Click)
                        colTeclasFuncion.Add(ControlPadre.Controls(i), Ttag(ControlPadre.Controls(i).Tag, "FUN"))
                    End If

                End If
                ' Val turns the tag text into the sort key, so "IND:1.5" gives 1.5 and text that
                ' is not numeric gives 0.
                If Ttag(ControlPadre.Controls(i).Tag, "IND") <> "" Then

                    'Leemos la propiedad de indice del control
                    matdOrden(iNumeroControles) = Val(Ttag(ControlPadre.Controls(i).Tag, "IND"))
                    matcNombres(iNumeroControles) = ControlPadre.Controls(i)
                    iNumeroControles += 1

                    'Asociamos los eventos
                    AddHandler ControlPadre.Controls(i).LostFocus, New System.EventHandler(AddressOf Controles_LostFocus)
                    AddHandler ControlPadre.Controls(i).GotFocus, New System.EventHandler(AddressOf Controles_GotFocus)
                    AddHandler ControlPadre.Controls(i).Validating, New System.ComponentModel.CancelEventHandler(AddressOf Controles_Validating)
                    AddHandler ControlPadre.Controls(i).Validated, New System.EventHandler(AddressOf Controles_Validated)
                    AddHandler ControlPadre.Controls(i).TextChanged, New System.EventHandler(AddressOf Controles_TextChanged)

                End If
                ' A control tagged LIN must be a C1TrueDBGrid. It is wrapped in a clLineas and
                ' stored under its LIN value, which is how the menu handlers below find it again
                ' from the active control.
                If Ttag(ControlPadre.Controls(i).Tag, "LIN") <> "" Then
                    'Es una rejilla de edición, la metemos en la col·lección de líneas

                    Dim tdrej As C1.Win.C1TrueDBGrid.C1TrueDBGrid = CType(ControlPadre.Controls(i), C1.Win.C1TrueDBGrid.C1TrueDBGrid)

                    Dim Lin As New clLineas(CType(Formulario, Form), tdrej, bdConexion, sNombreTablaCabecera)
                    colLineas.Add(Lin, Ttag(ControlPadre.Controls(i).Tag, "LIN"))

                End If

            Next i
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "RecorreControlesHijos")
        End Try
    End Sub

    Private Sub miEliminaLinea_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Elimina_Linea()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "miEliminaLinea")
        End Try
    End Sub

    Private Sub miMoverArriba_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If Ttag(cControlActivo.tag, "LIN") <> "" Then
            Dim Linea As clLineas = CType(colLineas.Item(Ttag(cControlActivo.TAG, "LIN")), clLineas)
            ' Row 0 gives -1, which MoverA rejects, so moving the first line up does nothing.
            MoverA(Linea.tdRejilla.Row - 1)
        End If
    End Sub

    Private Sub miMoverAbajo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Ttag(cControlActivo.tag, "LIN") <> "" Then
            Dim Linea As clLineas = CType(colLineas.Item(Ttag(cControlActivo.TAG, "LIN")), clLineas)
            MoverA(Linea.tdRejilla.Row + 1)
        End If
    End Sub

    Private Sub miMoverA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'Permitiremos mover una línea arbitrariamente en el grid a cualquier parte
        'mediante el siguiente script

        Dim Linea As clLineas
        If Ttag(cControlActivo.tag, "LIN") <> "" Then
            Linea = CType(colLineas.Item(Ttag(cControlActivo.TAG, "LIN")), clLineas)
            Dim fr As New frmIrAFila
            ' The dialog's limit counts only rows not marked deleted, matching what the grid
            ' shows. The 1-based row the user types is turned into a 0-based position below.
            fr.Maximo = dsDatos.Tables(Linea.NombreTablaLineas).Select("", "", DataViewRowState.CurrentRows).Length
            If fr.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
                MoverA(CInt(fr.Fila.Value - 1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the current grid line to visible position Fila. It turns visible positions into
    ''' absolute DataTable indexes by adding the deleted rows that come before them. It then copies
    ''' the row into a new one, deletes the original and inserts the copy. The moved line therefore
    ''' ends as a deleted row plus a new Added row.
    ''' </summary>
    Private Sub MoverA(ByVal Fila As Integer)
        'Situa una fila activa donde se pide
        Try
            Dim Linea As clLineas
            Dim filaMover, filaNueva As DataRow
            Dim iEliminadasFin, iEliminadasInicio As Integer
            Dim estadoFilaMover As DataRowState
            Dim filaDataGrid As Integer
            If Ttag(cControlActivo.tag, "LIN") <> "" Then
                Linea = CType(colLineas.Item(Ttag(cControlActivo.TAG, "LIN")), clLineas)
                If Fila < 0 Then
                    Exit Sub
                End If

                'Ahora calculamos la fila absoluta desde la visible 
                filaDataGrid = Linea.tdRejilla.Row
                'Vemos cuántas líneas eliminadas ya tenemos y no las vemos
                iEliminadasInicio = CalculaFilasEliminadas(dsDatos.Tables(Linea.NombreTablaLineas), filaDataGrid, True)
                filaDataGrid += iEliminadasInicio

                If filaDataGrid < 0 Or filaDataGrid > dsDatos.Tables(Linea.NombreTablaLineas).Rows.Count - 1 Then
                    Exit Sub
                End If


                'Movemos la línea que corresponde a la acción
                filaMover = dsDatos.Tables(Linea.NombreTablaLineas).Rows(filaDataGrid)
                estadoFilaMover = filaMover.RowState
                filaNueva = dsDatos.Tables(Linea.NombreTablaLineas).NewRow
                CopiaRegistro(dsDatos.Tables(Linea.NombreTablaLineas).Rows(filaDataGrid), filaNueva)
                ' Delete has to run before the target index is computed, because it changes the
                ' set of deleted rows that CalculaFilasEliminadas counts. A row that was still
                ' Added is removed from Rows altogether, not marked deleted.
                filaMover.Delete()
                'Calculamos la fila "definitiva" y la nueva
                iEliminadasFin = CalculaFilasEliminadas(dsDatos.Tables(Linea.NombreTablaLineas), Fila, True)
                dsDatos.Tables(Linea.NombreTablaLineas).Rows.InsertAt(filaNueva, Fila + iEliminadasFin)
                ' The grid is pointed at the visible position it was asked for, not at the
                ' absolute index.
                Linea.tdRejilla.Row = Fila

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "miMoverA")
        End Try


    End Sub



    ''' <summary>
    ''' Only watches for WM_CLOSE (0x10) and writes its code to the debug output. The message is
    ''' never altered.
    ''' </summary>
    Public Sub Formulario_WndProc(ByRef m As System.Windows.Forms.Message)

        Const WM_CLOSE As Int32 = &H10
        If m.Msg = WM_CLOSE Then
            Debug.Write(m.Msg)
        End If

    End Sub


    ''' <summary>
    ''' The debugger steps over this method.
    ''' </summary>
    <DebuggerStepThrough()> _
    Sub IniciaVentana(ByVal Sender As Object)
        ' Raises InicializaVentanas at most once per key for drop-downs, TSRejilla grids and
        ' controls tagged VEN:S. Line grids use the key "LIN:" plus their LIN tag, and other
        ' controls use their NBD tag. Keys already used are kept in sVentanasInicializadas as
        ' "|key|key".
        Try
            If Sender.GetType Is GetType(tsDropDown) Or Sender.GetType Is GetType(TSRejilla) Or Ttag(Sender.tag, "VEN") = "S" Then
                If Ttag(Sender.TAG, "LIN") <> "" Then
                    ' A trailing "|" is added before searching, so that the last stored key also
                    ' matches. For example, "|CLI" becomes "|CLI|", which contains "|CLI|".
                    If InStr(sVentanasInicializadas & "|", "|LIN:" & Ttag(Sender.tag, "LIN") & "|") = 0 Then
                        RaiseEvent InicializaVentanas("LIN:" & Ttag(Sender.tag, "LIN"))
                        sVentanasInicializadas &= "|LIN:" & Ttag(Sender.tag, "LIN")
                    End If
                Else
                    If InStr(sVentanasInicializadas & "|", "|" & Ttag(Sender.tag, "NBD") & "|") = 0 Then
                        RaiseEvent InicializaVentanas(Ttag(Sender.tag, "NBD"))
                        sVentanasInicializadas &= "|" & Ttag(Sender.tag, "NBD")
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error IniciaVentana")
        End Try

    End Sub

    ''' <summary>
    ''' Campos is a pipe-separated list of column names. Empty entries, such as the one after a
    ''' trailing "|", are skipped. Setting Unique makes the DataTable add a unique constraint on
    ''' that column.
    ''' </summary>
    Private Sub EstableceCamposUnicos(ByRef Datos As DataSet, ByVal Tabla As String, ByVal Campos As String)
        ' No funciona, porque activa el cumplimiento de la primary key y no se puede actualizar la base de datos
        Dim acampos() As String

        Try

            If Not IsNothing(Campos) Then
                acampos = Campos.Split("|")
                For Each sCampo As String In acampos
                    If sCampo.Trim <> "" Then
                        Datos.Tables(Tabla).Columns.Item(sCampo).Unique = True
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error estableciendo campos únicos")
        End Try
    End Sub

    ''' <summary>
    ''' With Descendiente set, it scans from row 0 and pushes the limit one row further for each
    ''' deleted row found. The result is the number of deleted rows before the FilaInicial-th live
    ''' row, capped at the end of the table. Otherwise it counts the deleted rows from FilaInicial
    ''' to the end. A negative FilaInicial gives 0 in the first mode.
    ''' </summary>
    Public Function CalculaFilasEliminadas(ByVal Tabla As DataTable, ByVal FilaInicial As Integer, ByVal Descendiente As Boolean) As Integer
        'Calcula el número de líneas eliminadas
        Dim i, j, k As Integer
        j = 0
        If Descendiente Then
            k = Math.Min(FilaInicial, Tabla.Rows.Count - 1)
            Do While i <= k
                If Tabla.Rows(i).RowState = DataRowState.Deleted Then
                    j += 1
                    k = Math.Min(k + 1, Tabla.Rows.Count - 1)
                End If
                i += 1
            Loop
        Else
            For i = FilaInicial To Tabla.Rows.Count - 1
                If Tabla.Rows(i).RowState = DataRowState.Deleted Then j += 1
            Next
        End If

        Return j
    End Function

    ''' <summary>
    ''' With Xs0 = 0, it only expands the leading bracket codes of X into character sets. With any
    ''' other Xs0, it runs a position-by-position substitution over X. Each output character is
    ''' chosen through a pseudo-random shift seeded from the key and from the length of X. A
    ''' positive Xs0 encodes from the Jco0 alphabet into Jcd0. A negative Xs0 swaps the alphabets
    ''' and reverses the shift.
    ''' </summary>
    Public Shared Function FEncS(ByVal X As String, ByVal Jco0 As String, ByVal Jcd0 As String, ByVal Xs0 As Long) As String
        Dim Claves As String = ""
        Dim xs2, Xs As Long
        Dim xs1, uc, ord1, ord2, ord3, ord4, cc, dd, ud As Long
        Dim i As Integer
        Dim jco, jcd As String
        Dim SigX As Integer
        Dim c, cd As String

        Dim XX As String

        If Xs0 = 0 Then
            XX = X
            ' Leading codes such as [AM], [N] or [JO1] can be chained, and each one appends its
            ' set. The first text that is not a code ends the loop and is kept as literal
            ' characters.
            Do

                Xs2 = 0
                If Left(XX, 3) = "[V]" Then
                    Claves &= ""
                    XX = Mid(XX, 4)
                    Xs2 = 1
                End If
                If Left(XX, 4) = "[AM]" Then
                    Claves &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
                    XX = Mid(XX, 5)
                    Xs2 = 1
                End If
                If Left(XX, 4) = "[Am]" Then
                    Claves &= "abcdefghijklmnopqrstuvwxyz"
                    XX = Mid(XX, 5)
                    Xs2 = 1
                End If
                If Left(XX, 3) = "[N]" Then
                    Claves &= "0123456789"
                    XX = Mid(XX, 4)
                    Xs2 = 1
                End If
                If Left(XX, 4) = "[AN]" Then
                    Claves &= "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
                    XX = Mid(XX, 5)
                    Xs2 = 1
                End If
                If Left(XX, 5) = "[JO1]" Then
                    Claves &= "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789" & _
                    "ÁÉÍÓÚáéíóúÄËÏÖÜäëïöüÂÊÎÔÛâêîôûºªÑñÇç'.,+-_@/\* =#|!:;$%&"
                    XX = Mid(XX, 6)
                    Xs2 = 1
                End If
                If Left(XX, 5) = "[JD1]" Then
                    Claves &= "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789" & _
                    "ÁÉÍÓÚáéíóúÄËÏÖÜäëïöüÂÊÎÔÛâêîôûºªÑñÇç'.,+-_@/\*)=#|!:;$%&"
                    XX = Mid(XX, 6)
                    Xs2 = 1
                End If
                If Xs2 = 0 Then Exit Do
            Loop

            Return (Claves & XX)
        Else

            ' Raises run-time error 11 unless the key has at least nine digits.
            If Math.Abs(Xs0) < 100000000 Then Error 11

            SigX = Math.Sign(Xs0)

            If SigX > 0 Then
                jco = Jco0
                jcd = Jcd0
            Else
                jco = Jcd0
                jcd = Jco0
            End If
            'Conversión a coma extendida en caso de coma reducida
            jco = FEncS(jco, "", "", 0)
            jcd = FEncS(jcd, "", "", 0)

            cc = Len(jco)
            dd = Len(jcd)
            ' In VB a True comparison is -1, so an empty alphabet counts as 256 symbols, which
            ' means raw character codes are used. Otherwise its length is used unchanged.
            uc = cc - ((cc = 0) * 256)
            ud = dd - ((dd = 0) * 256)

            ' In both directions ord2 ends up as the size of the expanded Jcd0 alphabet, since
            ' decoding swaps the two alphabets.
            If SigX > 0 Then
                ord2 = ud
            Else
                ord2 = uc
            End If

            ' The seed depends only on the key and the text length. Output has the same length as
            ' input, so the decoder gets the same seed.
            xs1 = Math.Abs(Xs0) + ((Len(X) Mod 1000) * 611957)

            Xs = Math.Abs(Xs0) Mod ord2

            For i = 1 To Len(X)

                c = Mid(X, i, 1)
                ' ord3 is the 1-based position of the character in the source alphabet, or its
                ' code plus 1 when there is no alphabet. A character missing from the alphabet
                ' clears the result and raises error 11.
                If cc Then
                    ord3 = InStr(jco, c)
                Else
                    ord3 = Asc(c) + 1
                End If

                If ord3 = 0 Then
                    Claves = ""
                    Error 11
                End If

                ' This is the minimal standard multiplicative generator using Schrage's method,
                ' which keeps every product within Long range.
                xs1 = (16807 * (xs1 Mod 127773) - 2836 * (xs1 \ 127773))
                If xs1 < 0 Then xs1 += 2147483647

                ' ud is reused here as the random offset, which lies between 0 and ord2 - 1.
                ud = Int((xs1 / 2147483647) * ord2)

                ' Adding 2 * ord2 keeps the sum positive before Mod. For example, with ord2 = 26,
                ' ord3 = 1 and a shift of 3, encoding gives (0 + 3 + 52) Mod 26 + 1 = 4. Decoding
                ' 4 with the same shift gives (3 - 3 + 52) Mod 26 + 1 = 1.
                ord1 = (ord3 - 1 + SigX * (ud + Xs) + 2 * ord2) Mod ord2 + 1

                ' ord4 is always the plain-text position, ord3 when encoding and ord1 when
                ' decoding. This keeps Xs changing the same way in both directions.
                If SigX > 0 Then ord4 = ord3 Else ord4 = ord1


                Xs = (Xs + (ord4 * 17)) Mod ord2

                If dd Then
                    cd = Mid(jcd, CInt(ord1), 1)
                Else
                    cd = Chr(ord1 - 1)
                End If
                Claves &= cd
            Next
            Return Claves
        End If
    End Function


    ''' <summary>
    ''' These values choose which Autorizaciones column CompruebaPermisos returns.
    ''' </summary>
    Public Enum TiposPermisosEnum
        Consultar = 0
        Nuevos = 1
        Eliminar = 2
        Modificar = 3
        Otros = 4
    End Enum

    ''' <summary>
    ''' An empty permission code always allows the action. Otherwise a row for the user itself is
    ''' tried first, then a row for the user's group. If neither exists, the result is False. The
    ''' user must exist in Usuarios, since its idGrupo is read without a check.
    ''' </summary>
    Public Function CompruebaPermisos(ByVal CodigoPermiso As String, ByVal idUsuario As Long, ByVal TipoPermiso As TiposPermisosEnum) As Boolean
        Dim drPermisos As DataRow
        Dim drUsuario As DataRow
        If CodigoPermiso <> "" Then
            ' Backslashes are doubled and single quotes are doubled, so the code can sit inside
            ' the quoted SQL literal.
            Dim sCodigoSeguro As String = CodigoPermiso.Replace("\", "\\").Replace("'", "''")
            drPermisos = Lee_Registro(bdConexion, "Autorizaciones", "CodigoPermiso='" & sCodigoSeguro & _
                                      "' and Tipo='USUARIO' and idUsuarioOgrupo=" & idUsuario, "", 0, False, True, Nothing)
            If drPermisos Is Nothing Then
                drUsuario = Lee_Registro(bdConexion, "Usuarios", "idUsuarios=" & idUsuario.ToString, "", 0, False, True, Nothing)
                drPermisos = Lee_Registro(bdConexion, "Autorizaciones", "CodigoPermiso='" & sCodigoSeguro & _
                  "' and Tipo='GRUPO' and idUsuarioOgrupo=" & drUsuario("idGrupo").ToString, "", 0, False, True, Nothing)
            End If
            If drPermisos Is Nothing Then
                Return False
            Else
                Select Case TipoPermiso
                    Case TiposPermisosEnum.Nuevos
                        ' The column value is turned into Boolean by implicit conversion.
                        Return drPermisos("PermitirNuevos")
                    Case TiposPermisosEnum.Consultar
                        Return drPermisos("PermitirConsultas")
                    Case TiposPermisosEnum.Eliminar
                        Return drPermisos("PermitirEliminaciones")
                    Case TiposPermisosEnum.Modificar
                        Return drPermisos("PermitirModificaciones")
                    Case TiposPermisosEnum.Otros
                        Return drPermisos("OtrosPermisos")
                    Case Else
                        Throw New Exception("Tipo Permiso no controlado")
                End Select
            End If
        End If
        Return True
    End Function

#End Region

End Class
