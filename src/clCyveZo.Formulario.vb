' Binds a Windows Forms form or UserControl to this class and sets up its data and input handling.
' Unless the form's tag has APSB set to "S", the constructor builds a header adapter and a DataSet
' schema from the table name or a given SELECT. It then collects the child controls, sorts them
' and registers them in colControles, caps text lengths and renumbers TabIndex. After that it
' gives each grid in colLineas context menus, an adapter, a schema, a relation to the header
' table, data binding and column defaults. The event handlers save and restore focus for MDI
' children, close the form when the user lacks the Consultar permission, and turn Enter into
' MueveCursor calls according to the active control's ENTER tag.
Imports System.Data.Common
Imports System.Windows.Forms
Imports C1.Win.C1TrueDBGrid

Partial Public Class clCyveZo
    ''' <summary>
    ''' When this stays empty, Formulario_Shown makes no permission check at all.
    ''' </summary>
    Private Permisos As String = ""
    ''' <summary>
    ''' Passed with Permisos to CompruebaPermisos when the form is first shown.
    ''' </summary>
    Private Usuario As Long = 0

    ''' <summary>
    ''' A 1-based VB Collection keyed by each control's NBD tag value, or by "CTRL-" plus its Name
    ''' when NBD is empty. A duplicate key makes Add throw, which ends the constructor in its outer
    ''' Catch.
    ''' </summary>
    Public colControles As New Collection
    ''' <summary>
    ''' Filled only through AgregaVentanasApoyo, keyed by the caller's Clave.
    ''' </summary>
    Private colVentanasApoyo As New Collection
    Public colTeclasFuncion As New Collection
    ''' <summary>
    ''' Each item is read as clLineas by the constructor once RecorreControlesHijos has run.
    ''' </summary>
    Public colLineas As New Collection
    ''' <summary>
    ''' Each item is read as clVentana on the first activation to build sNombreVentanas.
    ''' </summary>
    Public colVentanas As New Collection

    Public bNoTeclasFuncion As Boolean = False
    Public bSinComprobaciones As Boolean = False
    Public bMueveCursorDD As Boolean = False

    ''' <summary>
    ''' An exception anywhere in the outer Try shows a box titled "cyvezo new" and leaves the object
    ''' only partly set up, since the remaining steps are skipped.
    ''' </summary>
    Public Sub New(ByVal Formulario As Object,
                   ByVal NombreTabla As String,
                   ByVal ConexionBD As DbConnection,
                   Optional ByVal UtilizarConstruyeComando As Boolean = False,
                   Optional ByVal ClausulaSelectCabecera As String = "",
                   Optional ByVal CampoAutonumericoTraspasado As String = "",
                   Optional ByVal ColumnasSinInicializacion As String = "",
                   Optional ByVal CodigoPermisos As String = "",
                   Optional ByVal idUsuario As Long = 0)

        ' Assigned before the Try, so it holds even when the rest of construction fails.
        sCampoAutonumericoTraspasado = CampoAutonumericoTraspasado
        Try
            Permisos = CodigoPermisos
            Usuario = idUsuario
            Me.ColumnasSinInicializacion = ColumnasSinInicializacion
            Dim iControles, Contador, iContadorHijos, iTotalHijos As Integer
            Dim aControl() As Double = Nothing
            Dim aIndice() As Object = Nothing
            Dim sTagAux As String

            bUtilizarConstruyeComando = UtilizarConstruyeComando

            sNombreTablaCabecera = NombreTabla

            frmFormulario = Formulario

            Try
                ' Late-bound assignment; a form without a clcabecera member throws here and the
                ' error is ignored on purpose.
                frmFormulario.clcabecera = Me
            Catch ex As Exception

            End Try

            ' Without search there is no header adapter or DataSet, and later steps that need
            ' dsDatos are skipped.
            bAplicacionSinBusqueda = (clFuncionesGenericas.Ttag(frmFormulario.tag, "APSB") = "S")

            ' Anything that is not a UserControl is cast to Form. Activated, Deactivate and Shown
            ' are hooked only for forms, so the permission check and focus restore never run on a
            ' UserControl.
            If Not TypeOf Formulario Is System.Windows.Forms.UserControl Then
                Dim cFormPadre As Form = Formulario
                AddHandler cFormPadre.KeyPress, AddressOf Formulario_KeyPress
                AddHandler cFormPadre.KeyUp, AddressOf Formulario_KeyUp
                AddHandler cFormPadre.KeyDown, AddressOf Formulario_KeyDown
                AddHandler cFormPadre.Activated, AddressOf Formulario_Activated
                AddHandler cFormPadre.Deactivate, AddressOf Formulario_Deactivated
                AddHandler cFormPadre.Shown, AddressOf Formulario_Shown
            Else
                Dim cFormPadre As UserControl = Formulario
                AddHandler cFormPadre.KeyPress, AddressOf Formulario_KeyPress
                AddHandler cFormPadre.KeyUp, AddressOf Formulario_KeyUp
                AddHandler cFormPadre.KeyDown, AddressOf Formulario_KeyDown
            End If

            bdConexion = ConexionBD
            'Crea los Adapters y los DataSet
            If Not bAplicacionSinBusqueda Then


                ' A blank or whitespace-only clause falls back to selecting every column of the
                ' table; for a table named Clientes that gives "SELECT * FROM Clientes".
                sSqlCabecera = Microsoft.VisualBasic.IIf(Not ClausulaSelectCabecera.Trim = "", ClausulaSelectCabecera, "SELECT * FROM " & sNombreTablaCabecera)

                adCabecera = clFuncionesGenericas.NuevoAdaptador(sSqlCabecera, bdConexion)


                dsDatos = New DataSet
                clFuncionesGenericas.TSFillSchema(adCabecera, dsDatos, SchemaType.Mapped, sNombreTablaCabecera, 20000)
            End If

            ' The arrays it fills are then cut down to exactly iNumeroControles entries. With zero
            ' controls they become empty, and colControles(1) below throws into the outer Catch.
            RecorreControlesHijos(Formulario, CType(Formulario, Control), aControl, aIndice, iContadorHijos, iTotalHijos, iControles)
            ReDim Preserve aControl(0 To iNumeroControles - 1)
            ReDim Preserve aIndice(0 To iNumeroControles - 1)

            'Ordena los controles por el TabIndex(Comportamiento para bCambiaTabIndex = False)
            Array.Sort(aControl, aIndice)
            For Contador = 0 To iNumeroControles - 1

                'Recorre todos los controles
                sTagAux = clFuncionesGenericas.Ttag(aIndice(Contador).Tag, "NBD")
                If Not sTagAux = "" Then
                    iControles = iControles + 1
                    colControles.Add(aIndice(Contador), clFuncionesGenericas.Ttag(aIndice(Contador).Tag, "NBD"))

                    'Para los controles genericos (Texto) se ajusta la longitud maxima
                    Select Case colControles(iControles).GetType.ToString.ToUpper
                        Case "SYSTEM.WINDOWS.FORMS.CHECKBOX", _
                            "C1.WIN.C1INPUT.C1NUMERICEDIT", _
                            "SYSTEM.WINDOWS.FORMS.LABEL"
                        Case Else
                            ' The schema limit applies unless there is no search or the NBD value
                            ' starts with "N-E". A column with no limit reports MaxLength -1,
                            ' which Math.Max turns into 0. An NBD name missing from the header
                            ' table gives Nothing here and throws.
                            If Not (bAplicacionSinBusqueda Or (InStr(clFuncionesGenericas.Ttag(colControles(iControles).tag, "NBD"), "N-E") = 1)) Then
                                colControles(iControles).maxLength = Math.Max(0, dsDatos.Tables(sNombreTablaCabecera).Columns(sTagAux).MaxLength())
                            End If
                            If clFuncionesGenericas.Ttag(colControles(iControles).tag, "MXL") <> "" Then
                                ' MXL can only shrink the limit: with a schema length of 50, MXL
                                ' 20 gives 20 and MXL 80 stays 50. A limit of 0 (none) takes MXL.
                                ' A non-numeric MXL gives Val 0.
                                If colControles(iControles).maxLength = 0 Then
                                    colControles(iControles).maxLength = Val(clFuncionesGenericas.Ttag(colControles(iControles).tag, "MXL"))
                                Else
                                    colControles(iControles).maxLength = Math.Min(Val(clFuncionesGenericas.Ttag(colControles(iControles).tag, "MXL")), colControles(iControles).maxLength)
                                End If
                            End If
                    End Select

                    'Calcula el campo siguiente
                    If clFuncionesGenericas.Ttag(aIndice(Contador).tag, "SIG") <> "" Then sCampoSiguiente = sTagAux
                    ' Each of these marker checks overwrites the previous value, so in sorted
                    ' order the last control carrying the marker wins.
                    If clFuncionesGenericas.Ttag(aIndice(Contador).tag, "SIGE") <> "" Then sCampoSiguienteEspecial = sTagAux
                    If clFuncionesGenericas.Ttag(aIndice(Contador).tag, "SIGS") <> "" Then sCampoSiguienteSerie = sTagAux
                    ' Any control marked SIGS also fixes the series window name to
                    ' "VentanaSeries".
                    If clFuncionesGenericas.Ttag(aIndice(Contador).tag, "SIGS") <> "" Then sVentanaSerie = "VentanaSeries"

                Else
                    'El control que no está Trabajando con BaseDatos también se recorre
                    iControles = iControles + 1
                    ' Keying by Name means two unbound controls with the same Name collide and
                    ' throw.
                    colControles.Add(aIndice(Contador), "CTRL-" & aIndice(Contador).Name)
                End If
                ' TabIndex becomes the control's sorted position, 0 to n-1, and every collected
                ' control is made a tab stop.
                aIndice(Contador).TabIndex = Contador
                aIndice(Contador).TabStop = True
            Next
            ' The first registered control is active from the start; Formulario_KeyPress reads its
            ' tag.
            cControlActivo = colControles(1)

            'Lineas
            'Ahora ya tienen los nombres de las tablas
            Dim Linea As clLineas
            For Contador = 1 To colLineas.Count
                Linea = colLineas(Contador)
                ' Each grid line gets its own menu, named cm-1, cm-2 and so on in collection
                ' order.
                Linea.cmMenuLineas = New System.Windows.Forms.ContextMenu
                Linea.miEliminaLinea = New System.Windows.Forms.MenuItem
                Linea.cmMenuLineas.Name = "cm-" & Contador.ToString
                If Not Linea.tdRejilla.DescripcionLinea = "" Then
                    ' A DescripcionLinea of "Factura" gives the item text "Elimina Factura".
                    Linea.miEliminaLinea.Text = "Elimina " & Linea.tdRejilla.DescripcionLinea
                Else
                    Linea.miEliminaLinea.Text = "Elimina Linea"
                End If

                Linea.cmMenuLineas.MenuItems.Add(Linea.miEliminaLinea)
                AddHandler Linea.miEliminaLinea.Click, AddressOf miEliminaLinea_Click
                If Not Linea.tdRejilla.CampoOrden.Trim = "" Then
                    'Para poder mover la línea, la rejilla ha de estar en NoBind,eso significa que la aplicacion sólo admite buscar
                    ' aunque se pulse el alta y edita
                    Linea.miMoverA = New System.Windows.Forms.MenuItem
                    Linea.miMoverA.Text = "Mover a ..."
                    Linea.cmMenuLineas.MenuItems.Add(Linea.miMoverA)
                    Linea.miMoverArriba = New System.Windows.Forms.MenuItem
                    Linea.miMoverArriba.Text = "Mover Arriba"
                    Linea.cmMenuLineas.MenuItems.Add(Linea.miMoverArriba)
                    Linea.miMoverAbajo = New System.Windows.Forms.MenuItem
                    Linea.miMoverAbajo.Text = "Mover Abajo"
                    Linea.cmMenuLineas.MenuItems.Add(Linea.miMoverAbajo)

                    AddHandler Linea.miMoverArriba.Click, AddressOf miMoverArriba_Click
                    AddHandler Linea.miMoverAbajo.Click, AddressOf miMoverAbajo_Click
                    AddHandler Linea.miMoverA.Click, AddressOf miMoverA_Click

                End If

                ' The menu and its handlers are built either way, but the grid only shows the menu
                ' when it allows both changes and deletion.
                If Not Linea.tdRejilla.bImpedirModificaciones And Linea.tdRejilla.AllowDelete Then
                    Linea.tdRejilla.ContextMenu = Linea.cmMenuLineas
                End If
                ' A screen without search (APSB) has no DataSet, so its grids get no adapter,
                ' schema or relation.
                If bAplicacionSinBusqueda Then
                    Linea.tdRejilla.clCab = Me
                    Continue For
                End If
                ' Either SQL form has ";" appended before the adapter is created on the line's own
                ' connection.
                If Linea.tdRejilla.CadenaSQL = "" Then
                    Linea.adLineas = clFuncionesGenericas.NuevoAdaptador("SELECT * FROM " & Linea.NombreTablaLineasBD & ";", Linea.bdConexionLinea)
                Else
                    Linea.adLineas = clFuncionesGenericas.NuevoAdaptador(Linea.tdRejilla.CadenaSQL & ";", Linea.bdConexionLinea)

                End If
                ' The grid gets a chance to act on the adapter and DataSet just before and just
                ' after its schema is loaded.
                Linea.tdRejilla.LanzaAntesFillSchema(Linea.adLineas, dsDatos)
                clFuncionesGenericas.TSFillSchema(Linea.adLineas, dsDatos, SchemaType.Mapped, Linea.NombreTablaLineas, 20000)
                Linea.tdRejilla.LanzaDespuesFillSchema(Linea.adLineas, dsDatos)
                ' RestriccionesAEliminar is read as a "|"-separated list of column names, and
                ' matching ignores case. Wrapping it in "|" makes only whole names match:
                ' "CODIGO|LINEA" becomes "|CODIGO|LINEA|", which contains "|LINEA|" but not
                ' "|LIN|". Only the first column of each unique constraint is compared.
                If Not Linea.tdRejilla.RestriccionesAEliminar = "" Then
                    Dim sRestricciones As String
                    Dim i As Integer
                    Dim cs As Constraint
                    Dim ucs As UniqueConstraint
                    sRestricciones = "|" & Linea.tdRejilla.RestriccionesAEliminar.ToUpper & "|"
                    ' The loop walks backwards so that removing a constraint does not shift the
                    ' positions still to be visited.
                    For i = dsDatos.Tables(Linea.NombreTablaLineas).Constraints.Count - 1 To 0 Step -1
                        cs = dsDatos.Tables(Linea.NombreTablaLineas).Constraints.Item(i)
                        If cs.GetType Is GetType(UniqueConstraint) Then
                            ucs = CType(cs, UniqueConstraint)
                            If sRestricciones.Contains("|" & ucs.Columns(0).ColumnName.ToUpper & "|") Then
                                dsDatos.Tables(Linea.NombreTablaLineas).Constraints.Remove(cs)
                            End If
                        End If
                    Next i
                End If

                ' The relation links the header column named by the grid's CREC tag value to the
                ' line column named by its CREL tag value. A missing column throws here and skips
                ' the rest of the setup.
                dsDatos.Relations.Add(sNombreTablaCabecera & "_" & Linea.NombreTablaLineas,
                                        dsDatos.Tables(sNombreTablaCabecera).Columns(clFuncionesGenericas.Ttag(CType(Linea.tdRejilla.Tag, String), "CREC")),
                                        dsDatos.Tables(Linea.NombreTablaLineas).Columns(clFuncionesGenericas.Ttag(CType(Linea.tdRejilla.Tag, String), "CREL")))
                ' Binding through the relation path "Header.Header_Lines" shows only the child
                ' rows of the current header row.
                Linea.tdRejilla.SetDataBinding(dsDatos, sNombreTablaCabecera & "." & sNombreTablaCabecera & "_" & Linea.NombreTablaLineas, True)

                ' Each command the grid supplies is moved to the line connection before it is
                ' handed to the adapter.
                If Not IsNothing(Linea.tdRejilla.ComandoActualizar) Then
                    Linea.tdRejilla.ComandoActualizar.Connection = Linea.bdConexionLinea
                    Linea.adLineas.UpdateCommand = Linea.tdRejilla.ComandoActualizar

                End If
                If Not IsNothing(Linea.tdRejilla.ComandoInsertar) Then
                    Linea.tdRejilla.ComandoInsertar.Connection = Linea.bdConexionLinea
                    Linea.adLineas.InsertCommand = Linea.tdRejilla.ComandoInsertar
                End If
                If Not IsNothing(Linea.tdRejilla.ComandoEliminar) Then
                    Linea.tdRejilla.ComandoEliminar.Connection = Linea.bdConexionLinea
                    Linea.adLineas.DeleteCommand = Linea.tdRejilla.ComandoEliminar
                End If
                Dim aLinea() As String = {Linea.tdRejilla.CampoIndiceConstruyeComando}


                ' ConstruyeComando is called only when an index field is named, and it runs after
                ' the grid's own commands have been assigned.
                If Not Trim(Linea.tdRejilla.CampoIndiceConstruyeComando) = "" Then
                    clFuncionesGenericas.ConstruyeComando(Linea.adLineas, dsDatos.Tables(Linea.NombreTablaLineas), Linea.NombreTablaLineasBD, aLinea, Linea.NombreTablaLineas & "." & clFuncionesGenericas.Ttag(CType(Linea.tdRejilla.Tag, String), "CREL"), Linea.bdConexionLinea, "")
                End If

                Dim dgColumna As C1.Win.C1TrueDBGrid.C1DataColumn
                ' Boolean columns default to False. Double, Decimal, Int32, Int16 and Single
                ' columns default to 0 only when they have no default yet; other types are left
                ' unchanged.
                For f As Integer = 0 To Linea.tdRejilla.Columns.Count - 1
                    dgColumna = Linea.tdRejilla.Columns(f)
                    If Not dgColumna.DataField.ToString = "" Then
                        Dim sTipo As String
                        sTipo = dsDatos.Tables(Linea.NombreTablaLineas).Columns(dgColumna.DataField).DataType.ToString.ToUpper
                        'Condicion para ver si el campo va a ser numerico o de cadena(Texto)
                        If sTipo = "SYSTEM.BOOLEAN" Then
                            dgColumna.DefaultValue = False
                        ElseIf sTipo = "SYSTEM.DOUBLE" _
                            Or sTipo = "SYSTEM.DECIMAL" _
                            Or sTipo = "SYSTEM.INT32" _
                            Or sTipo = "SYSTEM.INT16" _
                            Or sTipo = "SYSTEM.SINGLE" Then
                            If dgColumna.DefaultValue = Nothing Then
                                dgColumna.DefaultValue = 0
                            End If
                        End If
                        ' Columns without a length limit report -1, which becomes a DataWidth of
                        ' 0.
                        dgColumna.DataWidth() = Math.Max(0, dsDatos.Tables(Linea.NombreTablaLineas).Columns(dgColumna.DataField).MaxLength)
                    End If
                Next
                ' This back-reference is set last for bound grids; in the no-search case it is set
                ' earlier, before the loop moves on.
                Linea.tdRejilla.clCab = Me

            Next

        Catch Exception As Exception
            MsgBox(Exception.Message, vbExclamation, "cyvezo new")
        End Try

    End Sub

    ''' <summary>
    ''' A duplicate key shows a message, and the window is then not added.
    ''' </summary>
    Friend Sub AgregaVentanasApoyo(ByVal Ventana As Form, ByVal Clave As String)
        Try
            colVentanasApoyo.Add(Ventana, Clave)
        Catch exception As Exception
            MsgBox(exception.Message, vbExclamation, "AgregaVentanasApoyo")
        End Try
    End Sub


    ''' <summary>
    ''' The debugger steps over this handler.
    ''' </summary>
    <DebuggerStepThrough()>
    Private Sub Formulario_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            'Parte que nos valdira si necesitamos hacer esta rutina
            If Not bPrimeraVezActivado Then
                bPrimeraVezActivado = True
                For Each ventanaAux As clVentana In colVentanas
                    sNombreVentanas = sNombreVentanas & "|" & ventanaAux.NombreVentana
                Next
                sNombreVentanas = "|" & sNombreVentanas & "|"
            End If
            ' For an MDI child, the control saved by Formulario_Deactivated is made active again,
            ' and the deactivated flag is cleared.
            Dim f As Form = frmFormulario
            If f.IsMdiChild Then
                If Not IsNothing(cControlActivoMDI) Then
                    f.ActiveControl = Nothing
                    f.ActiveControl = cControlActivoMDI
                End If

                bMDIDesactivado = False
            End If
        Catch exception As Exception
            MsgBox(exception.Message, vbExclamation, "Formulario_Activated")
        End Try

    End Sub
    ''' <summary>
    ''' Without Consultar permission, bCerrando is set and the form is closed right after it first
    ''' appears.
    ''' </summary>
    Private Sub Formulario_Shown(ByVal sender As Object, ByVal e As System.EventArgs)
        If Permisos <> "" Then
            If Not CompruebaPermisos(Permisos, Usuario, TiposPermisosEnum.Consultar) Then
                MsgBox("No tiene permisos para utilizar esta aplicación", MsgBoxStyle.Exclamation, "Atención")
                bCerrando = True
                frmFormulario.close()
            End If
        End If
    End Sub


    ''' <summary>
    ''' An MDI child records its focused control here so that Formulario_Activated can restore it.
    ''' </summary>
    Private Sub Formulario_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim f As Form = frmFormulario
            If f.IsMdiChild Then
                bMDIDesactivado = True
                cControlActivoMDI = f.ActiveControl
            End If
        Catch exception As Exception
            MsgBox(exception.Message, vbExclamation, "Formulario_Activated")
        End Try
    End Sub


    ''' <summary>
    ''' On Enter, an ENTER tag of "E" leaves the key to normal processing. A tag of "N" moves the
    ''' cursor only when the active control has selected text, and any other value always moves it.
    ''' Setting Handled keeps the Enter character from reaching the control whenever MueveCursor
    ''' runs.
    ''' </summary>
    Friend Sub Formulario_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Try
            Select Case e.KeyChar
                Case ControlChars.Cr
                    If clFuncionesGenericas.Ttag(cControlActivo.tag, "ENTER") <> "E" Then
                        If clFuncionesGenericas.Ttag(cControlActivo.tag, "ENTER") <> "N" Then
                            e.Handled = True
                            MueveCursor()
                        ElseIf cControlActivo.selectionlength > 0 Then
                            e.Handled = True
                            MueveCursor()
                        End If
                    End If
            End Select
        Catch exception As Exception
            MsgBox(exception.Message, vbExclamation, "Formulario_KeyPress")
        End Try

    End Sub

End Class
