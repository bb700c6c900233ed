' Validates a bound control when it loses focus: while the form is in the "S/I" state, a control
' flagged with CIN loads the header row whose key equals its text, or starts a new header row. It
' then reloads each detail grid from the same header key and sets the form state to "EXISTE" or
' "NUEVO". Header and line data share dsDatos, drCabeceraActual and the adapters held by the
' class. Outside "S/I", the control's value is written into the current header row. Small handlers
' route function-key buttons and toolbar buttons to Formulario_FPulsado.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports System.Data.Common

Partial Public Class clCyveZo

    ''' <summary>
    ''' Validation handler for the form's controls: it may load or create the header row, rebind the
    ''' line grids and set e.Cancel; any exception is shown in a message box and does not cancel the
    ''' focus change.
    ''' </summary>
    Private Sub Controles_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
		Dim Cancel As Boolean
		Dim LineaActual As clLineas
		Dim iContador As Integer
		Dim sNombreCampoReal As String
		Dim sValorSel As String
		Dim sNumerador As String
		Dim sValorEnlaceCabecera As String
        Dim ctlControles As Object
        Dim sTipoColumna As String
		
		'Por si invocamos el evento validating desde código.
        Try
            If bMDIDesactivado Or bCerrando Then Exit Sub
			
            If bCerrando Then Exit Sub
            If bLimpiandoPantalla Then Exit Sub

            ' When the active control's tag has FUN "4" or "8", validation is skipped entirely;
            ' this check runs only when frmFormulario is not a UserControl.
            If Not TypeOf frmFormulario Is UserControl Then
                If clFuncionesGenericas.Ttag(frmFormulario.activecontrol.tag, "FUN") = "4" Or clFuncionesGenericas.Ttag(frmFormulario.activecontrol.tag, "FUN") = "8" Then Exit Sub
			End If
			
			' Handlers of AntesValidarControl can set Cancel to True; e.Cancel then keeps focus on
			' the control and nothing else runs.
			RaiseEvent AntesValidarControl(sender, Cancel)
			If Cancel = True Then
				e.Cancel = True
				Exit Sub
			End If
			
            '**Probamos con el sElEstado*
            Select Case sEstado
                Case "S/I"
                    ' The lookup runs only for a control whose tag has CIN = "S" and whose trimmed
                    ' text is not empty.
                    If (clFuncionesGenericas.Ttag(sender.tag, "CIN") = "S" And Trim(sender.text) <> "") Then
                        sNumerador = sender.text
                        Try
                            Dim sSES As String
                            ' With SES = "S", a SeleccionEspecial handler supplies the entire
                            ' query; otherwise the header SQL is filtered on the NBD column, e.g.
                            ' "<sSqlCabecera> WHERE CODIGO=@pValorClave;" with the control text as
                            ' the parameter.
                            If clFuncionesGenericas.Ttag(sender.tag, "SES") = "S" Then
                                sSES = ""
                                RaiseEvent SeleccionEspecial(sender, sSES)
                                adCabecera = clFuncionesGenericas.NuevoAdaptador(sSES, bdConexion)
                            Else
                                adCabecera = clFuncionesGenericas.NuevoAdaptador((sSqlCabecera & " WHERE " & clFuncionesGenericas.Ttag(sender.TAG, "NBD") & "=@pValorClave;"), bdConexion)
                                EstableceParametro(adCabecera.SelectCommand, "@pValorClave", sender.TEXT)
                            End If
                            clFuncionesGenericas.TSFill(adCabecera, dsDatos, sNombreTablaCabecera, 20000)
                            ' drCabeceraActual changes only when a row was found; otherwise it
                            ' keeps its previous value until the new-row branch below replaces it.
                            If dsDatos.Tables(sNombreTablaCabecera).Rows.Count > 0 Then drCabeceraActual = dsDatos.Tables(sNombreTablaCabecera).Rows(0)
                        Catch ex As Exception
                            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
                            ' A load failure returns the form to the S/I state and ends validation
                            ' without cancelling it.
                            EstadoSI()
                            Exit Sub
                        End Try

                        If bUtilizarConstruyeComando Then
                            Dim strCampoClave As String
                            strCampoClave = clFuncionesGenericas.Ttag(sender.TAG, "CSIN")
                            ' CSIN lists the key columns separated by commas, e.g.
                            ' "EMPRESA,CODIGO" becomes {"EMPRESA","CODIGO"}; when CSIN is empty,
                            ' the single NBD column is the key.
                            If Not strCampoClave = "" Then
                                clFuncionesGenericas.ConstruyeComando(adCabecera, dsDatos.Tables(sNombreTablaCabecera), sNombreTablaCabecera, strCampoClave.Split(","c), "", bdConexion, sCampoAutonumericoTraspasado)
                            Else
                                clFuncionesGenericas.ConstruyeComando(adCabecera, dsDatos.Tables(sNombreTablaCabecera), sNombreTablaCabecera, New String() {clFuncionesGenericas.Ttag(sender.TAG, "NBD")}, "", bdConexion, sCampoAutonumericoTraspasado)
                            End If
                        Else
                            coComando = clFuncionesGenericas.NuevoCommandBuilder(adCabecera, sCampoAutonumericoTraspasado)
                        End If

                        ' colLineas is indexed from 1. Each line grid is filled from the same
                        ' header key, whether the header row exists or is new.
                        For iContador = 1 To colLineas.Count
                            LineaActual = colLineas.Item(iContador)
                            ' The link value comes from the header column named by the grid's
                            ' CREC. With no header row, it starts empty and
                            ' LanzaObtieneValorEnlace lets the grid supply one.
                            If dsDatos.Tables(sNombreTablaCabecera).Rows.Count > 0 Then
                                sValorEnlaceCabecera = dsDatos.Tables(sNombreTablaCabecera).Rows(0).Item(clFuncionesGenericas.Ttag(LineaActual.tdRejilla.Tag, "CREC"))
                            Else
                                sValorEnlaceCabecera = ""
                                LineaActual.tdRejilla.LanzaObtieneValorEnlace(sValorEnlaceCabecera)
                            End If
                            If LineaActual.tdRejilla.CadenaSQL = "" Then
                                LineaActual.adLineas.SelectCommand.CommandText = "SELECT * FROM " & LineaActual.NombreTablaLineasBD & " WHERE " & clFuncionesGenericas.Ttag(LineaActual.tdRejilla.Tag, "CREL") & "=@pEnlaceCabecera " & LineaActual.tdRejilla.CadenaOrder & ";"
                            Else
                                ' A custom grid SQL that already has " WHERE " (checked
                                ' case-insensitively) gets the link filter joined with AND, e.g.
                                ' "SELECT * FROM L WHERE ACTIVO=1 AND CAB=@pEnlaceCabecera ...;",
                                ' otherwise with WHERE; CadenaOrder is appended after the filter.
                                If InStr(LineaActual.tdRejilla.CadenaSQL.ToUpper, " WHERE ") > 0 Then
                                    LineaActual.adLineas.SelectCommand.CommandText = LineaActual.tdRejilla.CadenaSQL & " AND " & clFuncionesGenericas.Ttag(LineaActual.tdRejilla.Tag, "CREL") & "=@pEnlaceCabecera " & LineaActual.tdRejilla.CadenaOrder & ";"
                                Else
                                    LineaActual.adLineas.SelectCommand.CommandText = LineaActual.tdRejilla.CadenaSQL & " WHERE " & clFuncionesGenericas.Ttag(LineaActual.tdRejilla.Tag, "CREL") & "=@pEnlaceCabecera " & LineaActual.tdRejilla.CadenaOrder & ";"
                                End If
                            End If
                            EstableceParametro(LineaActual.adLineas.SelectCommand, "@pEnlaceCabecera", sValorEnlaceCabecera)
                            ' LanzaAntesFill and LanzaDespuesFill wrap the fill so the grid can
                            ' adjust the adapter or the filled data.
                            LineaActual.tdRejilla.LanzaAntesFill(LineaActual.adLineas, dsDatos)
                            clFuncionesGenericas.TSFill(LineaActual.adLineas, dsDatos, LineaActual.NombreTablaLineas, 20000)
                            LineaActual.tdRejilla.LanzaDespuesFill(LineaActual.adLineas, dsDatos)
                            ' An update command builder is created only when the grid has no
                            ' ComandoActualizar of its own.
                            If IsNothing(LineaActual.tdRejilla.ComandoActualizar) Then
                                LineaActual.coComandoLinea = clFuncionesGenericas.NuevoCommandBuilder(LineaActual.adLineas, "")
                            End If
                            ' The grid binds through the relation named "<header>_<lines>" under
                            ' the header table, so dsDatos must contain a relation with that name
                            ' for the binding to succeed.
                            LineaActual.tdRejilla.SetDataBinding(dsDatos, sNombreTablaCabecera & "." & sNombreTablaCabecera & "_" & LineaActual.NombreTablaLineas, True)
                            EstableceCamposUnicos(dsDatos, LineaActual.NombreTablaLineas, LineaActual.tdRejilla.CamposUnicos)
                        Next iContador
                        ' For an existing header, every control with an NBD column is refreshed
                        ' from the loaded row; fields with GE = "S" go through FEncS first, and
                        ' "N-E:" fields are skipped.
                        If dsDatos.Tables(sNombreTablaCabecera).Rows.Count > 0 Then
                            For Each ctlControles In colControles
                                sNombreCampoReal = clFuncionesGenericas.Ttag(ctlControles.Tag, "NBD")
                                If sNombreCampoReal <> "" Then
                                    If clFuncionesGenericas.Ttag(ctlControles.TAG, "GE") = "S" Then
                                        If Not InStr(clFuncionesGenericas.Ttag(ctlControles.tag, "NBD"), "N-E:") = 1 Then
                                            AsignaValorAFila(drCabeceraActual, sNombreCampoReal, FEncS(drCabeceraActual(sNombreCampoReal).ToString, "", "", -197312220L), False, True, False)
                                        End If
                                    Else
                                        If Not InStr(clFuncionesGenericas.Ttag(ctlControles.tag, "NBD"), "N-E:") = 1 Then
                                            AsignaValorAFila(drCabeceraActual, sNombreCampoReal, drCabeceraActual(sNombreCampoReal), False, True, False)
                                        End If
                                    End If
                                End If
                            Next
                            Estado = "EXISTE"
                        ElseIf clFuncionesGenericas.Ttag(sender.TAG, "SIG") = "" And clFuncionesGenericas.Ttag(sender.TAG, "SIGE") = "" And clFuncionesGenericas.Ttag(sender.TAG, "SIGS") = "" Or bPeticionNuevo = True Then
                            bPeticionNuevo = False
                            ' The new header row is added to the table before InicializaDr runs,
                            ' and the typed key from the sender is then written into it.
                            drCabeceraActual = dsDatos.Tables(sNombreTablaCabecera).NewRow()
                            dsDatos.Tables(sNombreTablaCabecera).Rows.Add(drCabeceraActual)
                            InicializaDr(drCabeceraActual)
                            AsignaValorAFila(drCabeceraActual, clFuncionesGenericas.Ttag(sender.tag, "NBD"), sender.text, True, True, True)
                            For Each ctlControles In colControles
                                sNombreCampoReal = clFuncionesGenericas.Ttag(ctlControles.Tag, "NBD")
                                If sNombreCampoReal <> "" Then
                                    ' VIN holds a default value for each control on a new record.
                                    sValorSel = clFuncionesGenericas.Ttag(ctlControles.tag, "VIN")
                                    If sValorSel <> "" And InStr(sNombreCampoReal, "N-E:") = 1 Then
                                        ' An N-E field has no column in the row: its default goes
                                        ' to the control only.
                                        AsignaValorAFila(drCabeceraActual, sNombreCampoReal, sValorSel, False, True, False)
                                    ElseIf sValorSel <> "" Then
                                        ' The column's .NET type decides the conversion: numeric
                                        ' columns receive Val(sValorSel), e.g. "12" gives 12 and
                                        ' "12abc" gives 12; other types receive the text
                                        ' unchanged.
                                        sTipoColumna = drCabeceraActual.Table.Columns(clFuncionesGenericas.Ttag(ctlControles.tag, "NBD")).DataType.ToString.ToUpper
                                        Select Case sTipoColumna
                                            Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE"
                                                AsignaValorAFila(drCabeceraActual, clFuncionesGenericas.Ttag(ctlControles.tag, "NBD"), Val(sValorSel), True, True, False)
                                            Case Else
                                                AsignaValorAFila(drCabeceraActual, clFuncionesGenericas.Ttag(ctlControles.tag, "NBD"), sValorSel, True, True, False)
                                        End Select
                                    End If
                                End If
                            Next
                            Estado = "NUEVO"
                        Else 'If de si se puede cambiar el valor de la PK de la cabecera.
                            ' When new keys are not allowed, the user is told to press F1, the
                            ' form goes back to S/I and validation ends.
                            MsgBox("Para dar de alta registros nuevos pulse F1", MsgBoxStyle.Exclamation, "Error")
                            EstadoSI()
                            Exit Sub
                        End If
                    End If
            End Select
			
			' Outside the S/I state, the sender itself, not its text, is passed to
			' AsignaValorAFila for its NBD column, unless bAplicacionSinBusqueda is set or the
			' field is "N-E:".
			If Not Estado = "S/I" Then
                If Not Cancel Then
                    If clFuncionesGenericas.Ttag(sender.tag, "NBD") <> "" Then
                        If Not bAplicacionSinBusqueda And Not InStr(clFuncionesGenericas.Ttag(sender.tag, "NBD"), "N-E:") = 1 Then
                            AsignaValorAFila(drCabeceraActual, clFuncionesGenericas.Ttag(sender.tag, "NBD"), sender, True, True, False)
                        End If
                    End If
                Else
                    If Not IsNothing(e) Then e.Cancel = True
                End If
            End If
			
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Controles_Validating")
        End Try
		
	End Sub
	
    ''' <summary>
    ''' Adds a string-typed parameter to the command, first removing any parameter with the same
    ''' name, so that reusing an adapter's SelectCommand on later validations never leaves two
    ''' parameters with one name.
    ''' </summary>
    Private Sub EstableceParametro(ByVal cmComando As DbCommand, ByVal sNombre As String, ByVal sValor As String)
        If cmComando.Parameters.Contains(sNombre) Then cmComando.Parameters.RemoveAt(sNombre)
        Dim prParametro As DbParameter = cmComando.CreateParameter()
        prParametro.ParameterName = sNombre
        prParametro.DbType = System.Data.DbType.String
        prParametro.Value = sValor
        cmComando.Parameters.Add(prParametro)
    End Sub

    ''' <summary>
    ''' Sends the FUN value from the clicked button's tag to Formulario_FPulsado, together with the
    ''' form's active control; errors are shown, not raised.
    ''' </summary>
    Private Sub bF_Click(ByVal sender As Object)
        Try
            Formulario_FPulsado(clFuncionesGenericas.Ttag(sender.TAG, "FUN"), frmFormulario.activecontrol, False)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "bF_Click")
        End Try
    End Sub

	Private Sub tlbF_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs)
		Try
            ' Toolbar buttons without a FUN entry in their tag are ignored. For the rest, the
            ' button itself is passed as the source instead of the active control.
            If Not clFuncionesGenericas.Ttag(e.Button.Tag, "FUN") = "" Then
                Formulario_FPulsado(clFuncionesGenericas.Ttag(e.Button.Tag, "FUN"), e.Button, False)
            End If
		Catch ex As Exception
             MsgBox(ex.Message, MsgBoxStyle.Exclamation, "tlbF_Click")
		End Try
	End Sub
End Class
