' Handles a function key or toolbar button press on the form and turns it into an action. It first
' resolves the action code and a search-control flag from the sender's tag or the registered key
' entry, then raises AntesFPulsado. It then dispatches on the action: store, lookup selection,
' line deletion, screen clearing, record deletion, closing, or validating the active control. It
' raises DespuesFPulsado and, for select or store, applies follow-up cursor moves. The shared flag
' bFPulsada marks a press in progress.
Imports C1.Win.C1TrueDBGrid

Partial Public Class clCyveZo
#Region "Procedimientos clCabecera"
    ''' <summary>
    ''' Tecla is both the key into colTeclasFuncion and the fallback action code; Forzado lets a
    ''' disabled key or button still run.
    ''' </summary>
    Public Sub Formulario_FPulsado(ByVal Tecla As String, ByVal sender As Object, Optional ByVal Forzado As Boolean = False)
        Try
            Dim bError As Boolean
            Dim bEsControlDeBusqueda As Boolean
            Dim tRejilla As TSRejilla = Nothing
            Dim sAccionTecla As String
            Dim sEstado As String

            ' The state is captured before dispatch because BORRA changes Estado, and the store
            ' follow-up near the end must test the state as it was at press time.
            sEstado = Estado.ToString

            bFPulsada = True
            ' While bNoTeclasFuncion is set, presses are ignored entirely and no events are
            ' raised.
            If Not bNoTeclasFuncion Then
                Try
                    ' A toolbar sender carries its own tag and Enabled; any other sender is
                    ' checked through the colTeclasFuncion entry for Tecla, though VCO is still
                    ' read from sender.tag.
                    If sender.GetType Is GetType(ToolBar) Then
                        If sender.enabled = False And Not Forzado Then Exit Sub
                        sAccionTecla = Ttag(sender.tag, "ACC")
                        ' An empty ACC falls back to the key, so a key "4" with no ACC dispatches
                        ' as SELECCIONA.
                        If sAccionTecla = "" Then sAccionTecla = Tecla
                        bEsControlDeBusqueda = False
                        If Ttag(sender.tag, "VCO") = "S" Then bEsControlDeBusqueda = True
                    Else
                        If colTeclasFuncion.Item(Tecla).ENABLED = False And Not Forzado Then Exit Sub
                        sAccionTecla = Ttag(colTeclasFuncion.Item(Tecla).tag, "ACC")
                        If sAccionTecla = "" Then sAccionTecla = Tecla
                        bEsControlDeBusqueda = False
                        If Ttag(sender.tag, "VCO") = "S" Then bEsControlDeBusqueda = True
                    End If
                Catch exTecla As Exception
                    ' Any failure while resolving the key, such as Tecla missing from
                    ' colTeclasFuncion, cancels the press silently.
                    bFPulsada = False : Exit Sub
                End Try
            Else
                Exit Sub
            End If

            RaiseEvent AntesFPulsado(Tecla)

            Select Case sAccionTecla
                Case "1", "ALMACENA"
                    ' The argument is True unless the form tag's ALMSL is "S"; a True result ends
                    ' the handler before DespuesFPulsado.
                    If TeclaF1Pulsada(Not Ttag(frmFormulario.tag, "ALMSL") = "S") Then
                        Exit Sub
                    End If
                Case "4", "SELECCIONA"
                    Try
                        Dim sTipoControl As String = cControlActivo.GetType.ToString
                        ' The type's full name is compared in upper case, as the other files do.
                        If sTipoControl.ToUpper = "CYVEZO.TSREJILLA" Then
                            tRejilla = cControlActivo
                            ' Locked columns get neither a lookup nor a selection change.
                            If Not tRejilla.Splits(0).DisplayColumns(tRejilla.Col).Locked Then
                                ' sNombreVentanas is pipe-delimited, so wrapping the DataField in
                                ' pipes matches whole names only.
                                If InStr(sNombreVentanas, "|" & tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.DataField & "|") Then
                                    tRejilla.EditActive = True
                                    Dim oVen As clVentana = colVentanas.Item(tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.DataField)
                                    oVen.Abre_Ventana(tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.DataField.ToString, "*")
                                    ' A blank return means the lookup was cancelled, and the cell
                                    ' keeps its value.
                                    If Trim(oVen.sValorRetorno) = "" Then bFPulsada = False : Exit Sub
                                    ' The old cell value is saved before it is overwritten with
                                    ' the lookup result.
                                    tRejilla.oValorAnteriorColumnaForzada = tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.Value
                                    tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.Value = oVen.sValorRetorno
                                Else
                                    ' Without a lookup window, F4 toggles between selecting the
                                    ' whole cell text and placing the caret at its end.
                                    If tRejilla.SelectedText = tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.Text Then
                                        tRejilla.SelectionStart = tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.Text.Length
                                        tRejilla.SelectionLength = 0
                                    Else
                                        tRejilla.SelectionStart = 0
                                        tRejilla.SelectionLength = tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.Text.Length
                                    End If
                                End If
                            End If
                        Else
                            ' A non-grid control opens the lookup window named by its tag's NBD,
                            ' unless it is read-only.
                            If Not cControlActivo.readonly Then
                                Dim oVen As clVentana = colVentanas.Item(Ttag(cControlActivo.tag, "NBD"))
                                oVen.Abre_Ventana(Ttag(cControlActivo.tag, "NBD"), "*")
                                If Trim(oVen.sValorRetorno) = "" Then
                                    cControlActivo.Focus()
                                    bFPulsada = False : Exit Sub
                                Else
                                    cControlActivo.Text = oVen.sValorRetorno
                                End If
                            End If
                        End If
                    Catch e As Exception
                        cControlActivo.Focus()
                        bFPulsada = False : Exit Sub
                    End Try
                Case "3", "ELILIN"
                    If Ttag(cControlActivo.TAG, "LIN") <> "" Then Elimina_Linea()
                Case "6", "BORRA"
                    ' bLimpiandoPantalla is raised only around the clearing, so other code can
                    ' tell a reset from user edits.
                    bLimpiandoPantalla = True
                    If Not bAplicacionSinBusqueda Then
                        Estado = "S/I"
                    Else
                        EstadoSI()
                    End If
                    bLimpiandoPantalla = False
                Case "7", "ELIMINA"
                    If Not bAplicacionSinBusqueda Then
                        Elimina()
                    End If

                Case "8", "SALIR"
                    ' bCerrando is set before close so closing handlers can see the exit came from
                    ' this key.
                    bCerrando = True

                    frmFormulario.close()
                Case Else


                    ' Any other key first validates a search control and writes its value into
                    ' drCabeceraActual, unless the NBD starts with "N-E".
                    If Ttag(cControlActivo.tag, "NBD") <> "" And bEsControlDeBusqueda Then
                        RaiseEvent AntesValidarControl(cControlActivo, bError)
                        If Not bError And Not bAplicacionSinBusqueda And Not Mid(Ttag(cControlActivo.tag, "NBD"), 1, 3) = "N-E" Then AsignaValorAFila(drCabeceraActual, Ttag(cControlActivo.tag, "NBD"), cControlActivo, True, True, True)
                    End If


                    ' Aseguro el foco
                    If colTeclasFuncion.Item(Tecla).GetType Is GetType(ToolBarButton) Then
                    Else
                        ' Moving focus to the key control and back is skipped for toolbar buttons.
                        colTeclasFuncion.Item(Tecla).focus()
                        cControlActivo.focus()
                    End If

                    Dim i As Integer
                    ' colLineas is 1-based; any grid still editing or holding a pending new row
                    ' stops the handler before DespuesFPulsado.
                    For i = 1 To colLineas.Count
                        Dim oLin As clLineas = colLineas.Item(i)
                        If oLin.tdRejilla.EditActive Or oLin.tdRejilla.AddNewMode = AddNewModeEnum.AddNewPending Then
                            MsgBox(oLin.tdRejilla.DescripcionLinea & " en edición.", MsgBoxStyle.OkOnly, "¡Atención!")
                            oLin.tdRejilla.Focus()
                            Exit Sub
                        End If
                    Next


            End Select

            RaiseEvent DespuesFPulsado(Tecla)

            If sAccionTecla = "4" Or sAccionTecla = "SELECCIONA" Then

                ' tRejilla is assigned only in the grid branch of the select case, which matches
                ' this same type test.
                If cControlActivo.GetType.ToString.ToUpper = "CYVEZO.TSREJILLA" Then
                    If Not tRejilla.Splits(0).DisplayColumns(tRejilla.Col).Locked Then
                        If InStr(sNombreVentanas, "|" & tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn.DataField & "|") Then
                            ' The grid's update events are forced only when FuerzaAntesActualizar
                            ' returns False; the cursor then moves on.
                            If Not tRejilla.FuerzaAntesActualizar(tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn) Then
                                tRejilla.FuerzaDespuesActualizar(tRejilla.Splits(0).DisplayColumns(tRejilla.Col).DataColumn)
                                MueveCursor()
                            End If
                        End If
                    End If
                Else
                    MueveCursor()
                End If
            ElseIf (sAccionTecla = "1" Or sAccionTecla = "ALMACENA") And sEstado = "S/I" And (sCampoSiguiente <> "" Or sCampoSiguienteEspecial <> "" Or sVentanaSerie <> "") Then
                bPeticionNuevo = True
                MueveCursor()
            End If

            bFPulsada = False
        Catch ex As Exception
            ' Unexpected errors are shown with the procedure name as the message box title.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Formulario_FPulsado")
        End Try

    End Sub
#End Region

End Class
