' Resets a data-entry screen to an empty state and handles the F1 key, which either starts a new
' record from that state or stores the record being edited. EstadoSI sets bLimpiandoPantalla while
' it empties the controls, so Controles_Validated raises no DespuesAsignarValor during the reset.
' TeclaF1Pulsada returns Nuevo's result when Estado is "S/I". In any other state it copies the
' active control into drCabeceraActual through AsignaValorAFila and then calls Almacena. The file
' also registers lookup windows in colVentanas, fills a DataRow with blank values by column type,
' and forwards control events.
Option Explicit On
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb


Partial Public Class clCyveZo

#Region " Properties "

    ''' <summary>
    ''' Works through colControles from 1 to Count. When the screen has search, each control with an
    ''' NBD tag is locked unless its CIN tag is "S". Check boxes and tsRejilla grids are locked
    ''' through Enabled, labels are left alone, and every other control is locked through ReadOnly.
    ''' </summary>
    Private Sub EstadoSI()
        Dim i As Integer
        Dim cCtrlTipo As String
        Try
            bLimpiandoPantalla = True
            If Not bAplicacionSinBusqueda Then
                ' The dataset is emptied only when the screen has search; with
                ' bAplicacionSinBusqueda its rows stay.
                dsDatos.EnforceConstraints = False
                dsDatos.Clear()
            End If
            For i = 1 To colControles.Count
                If Not bAplicacionSinBusqueda Then
                    If Ttag(colControles.Item(i).tag, "NBD") <> "" Then
                        cCtrlTipo = colControles.Item(i).GetType.ToString.ToUpper
                        Select Case cCtrlTipo
                            Case "SYSTEM.WINDOWS.FORMS.CHECKBOX", "CYVEZO.TSREJILLA"
                                If Ttag(colControles.Item(i).tag, "CIN") <> "S" Then
                                    colControles.Item(i).enabled = False 'se mata el control
                                Else
                                    colControles.Item(i).enabled = True 'se activa el control
                                End If
                            Case "SYSTEM.WINDOWS.FORMS.LABEL"
                            Case Else
                                If Ttag(colControles.Item(i).tag, "CIN") <> "S" Then
                                    colControles.Item(i).readonly = True 'se mata el control
                                Else
                                    colControles.Item(i).readonly = False 'se activa el control
                                End If
                        End Select
                    End If
                    ' Every tsRejilla gets bImpedirModificaciones here, whether or not it has an
                    ' NBD tag.
                    If colControles.Item(i).GetType.ToString.ToUpper = "CYVEZO.TSREJILLA" Then
                        colControles.Item(i).bImpedirModificaciones = True
                    End If
                End If
                ' Clearing runs even without search, for each control with an NBD tag: check boxes
                ' go to unchecked, date edits to Nothing, dropdowns to "", numeric edits to 0, and
                ' any other type gets empty Text.
                If Ttag(colControles.Item(i).tag, "NBD") <> "" Then
                    cCtrlTipo = colControles.Item(i).GetType.ToString.ToUpper
                    Select Case cCtrlTipo
                        Case "SYSTEM.WINDOWS.FORMS.CHECKBOX"
                            colControles.Item(i).Checked = False
                        Case "C1.WIN.C1INPUT.C1DATEEDIT"
                            colControles.Item(i).value = Nothing
                        Case "C1.WIN.C1INPUT.C1DROPDOWNCONTROL", "CYVEZO.TSDROPDOWN"
                            colControles.Item(i).value = ""
                            ' When a tsDropDown shows a special value, its hidden real value is
                            ' cleared as well, so no stale key remains behind the empty text. A
                            ' plain C1DropDownControl has neither.
                            If cCtrlTipo = "CYVEZO.TSDROPDOWN" AndAlso colControles.Item(i).mostrarvalorespecial Then
                                colControles.Item(i).valorrealoculto = ""
                            End If
                        Case "C1.WIN.C1INPUT.C1NUMERICEDIT"
                            colControles.Item(i).value = 0
                        Case Else
                            colControles.Item(i).text = ""
                    End Select
                End If
            Next
            ' Puts the first tab and the first control of colControles in front after the reset.
            If Not IsNothing(cPestana) Then cPestana.SelectedTab = cPestana.TabPages.Item(0)
            colControles.Item(1).focus()
            For i = 1 To colTeclasFuncion.Count
                ' And binds tighter than Or, so the last condition applies only to the FUN "1"
                ' clause. FUN "4" (ACC "" or SELECCIONA), FUN "8" (ACC "" or SALIR) and FUN "2"
                ' (ACC "") are always enabled. FUN "1" with ACC "ALMACENA" stays disabled when
                ' sCampoSiguiente, sCampoSiguienteEspecial and sVentanaSerie are all "". Every
                ' other key is disabled.
                If (Ttag(colTeclasFuncion.Item(i).tag, "FUN") = "4" And (Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "" Or Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "SELECCIONA")) Or _
                   (Ttag(colTeclasFuncion.Item(i).tag, "FUN") = "8" And (Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "" Or Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "SALIR")) Or _
                   (Ttag(colTeclasFuncion.Item(i).tag, "FUN") = "2" And Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "") Or _
                   (Ttag(colTeclasFuncion.Item(i).tag, "FUN") = "1" And (Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "" Or Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "ALMACENA")) And _
                   (sCampoSiguiente <> "" Or sCampoSiguienteEspecial <> "" Or sVentanaSerie <> "") Then
                    colTeclasFuncion.Item(i).enabled = True
                    ' Any enabled key with an IMGN tag gets the "Nuevo (F1)" tooltip and the image
                    ' index held in that tag.
                    If Ttag(colTeclasFuncion.Item(i).tag, "IMGN") <> "" Then
                        colTeclasFuncion.Item(i).tooltiptext = "Nuevo (F1)"
                        colTeclasFuncion.Item(i).imageindex = Val(Ttag(colTeclasFuncion.Item(i).tag, "IMGN"))
                    End If
                Else
                    colTeclasFuncion.Item(i).enabled = False
                End If
            Next i
            If Not bAplicacionSinBusqueda Then ctrlEstado.Text = "Estado: Sin Información"
            ' The flag is cleared before IniciaVentana, so events raised from that call reach
            ' DespuesAsignarValor.
            bLimpiandoPantalla = False

            ' IniciaVentana runs only while sVentanasInicializadas is Nothing. The next check then
            ' makes the string non-Nothing, so later resets skip it.
            If IsNothing(sVentanasInicializadas) Then
                IniciaVentana(cControlActivo)
            End If
            If IsNothing(sVentanasInicializadas) Then
                sVentanasInicializadas = ""
            End If

        Catch ex As Exception
            ' A failed reset must not keep DespuesAsignarValor off for good.
            bLimpiandoPantalla = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "EstadoSI")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' When Estado is "S/I", F1 means "new". It succeeds only when a next-field or series source is
    ''' set, and otherwise returns False without touching the controls.
    ''' </summary>
    Public Function TeclaF1Pulsada(Optional ByVal LimpiaPantalla As Boolean = True) As Boolean

        TeclaF1Pulsada = False
        Dim bCancelaTeclaF1ValidandoControl As Boolean
        Dim bAlmacenado As Boolean

        Try
            If Estado = "S/I" Then
                If sCampoSiguiente <> "" Or sCampoSiguienteEspecial <> "" Or sVentanaSerie <> "" Then

                    TeclaF1Pulsada = Nuevo()

                    Exit Function
                End If
                TeclaF1Pulsada = False
                Exit Function
            End If

            'valida el control antes de recoger el valor
            If Ttag(cControlActivo.tag, "NBD") <> "" Then
                RaiseEvent AntesValidarControl(cControlActivo, bCancelaTeclaF1ValidandoControl)

                ' The two calls differ only in the fourth argument: True for NBD tags that do not
                ' start with "N-E", False for those that do.
                If Not bCancelaTeclaF1ValidandoControl And Not bAplicacionSinBusqueda And Not Mid(Ttag(cControlActivo.tag, "NBD"), 1, 3) = "N-E" Then

                    AsignaValorAFila(drCabeceraActual, Ttag(cControlActivo.tag, "NBD"), cControlActivo, True, True, True)

                End If

                If Not bCancelaTeclaF1ValidandoControl And Not bAplicacionSinBusqueda And Mid(Ttag(cControlActivo.tag, "NBD"), 1, 3) = "N-E" Then

                    AsignaValorAFila(drCabeceraActual, Ttag(cControlActivo.tag, "NBD"), cControlActivo, False, True, True)

                End If

            End If

            ' CancelarTeclaFuncion is reset first, so only a value set while focus moves off the
            ' grid cancels the key. If it is set, focus goes back to the grid and F1 fails.
            If cControlActivo.GetType.ToString.ToUpper = "CYVEZO.TSREJILLA" Then
                cControlActivo.cancelarteclafuncion = False
                If Not bNoTeclasFuncion Then
                    ' A ToolBarButton has no Focus method, so its toolbar takes the focus instead.
                    If colTeclasFuncion.Item("1").GetType Is GetType(ToolBarButton) Then
                        colTeclasFuncion.Item("1").Parent.Focus()
                    Else
                        colTeclasFuncion.Item("1").focus()
                    End If
                End If
                If cControlActivo.CancelarTeclaFuncion = True Then
                    cControlActivo.focus()
                    TeclaF1Pulsada = False
                    Exit Function
                End If
            End If


            ' bAlmacenado stays False when validation was cancelled or there is no search, so the
            ' function then reports failure.
            If Not bCancelaTeclaF1ValidandoControl And Not bAplicacionSinBusqueda Then
                bAlmacenado = Almacena(LimpiaPantalla, False)
            End If

            ' After a failed store, focus goes back to an active grid so the user can correct it.
            If Not bAlmacenado And cControlActivo.GetType.ToString.ToUpper = "CYVEZO.TSREJILLA" Then
                cControlActivo.focus()
            End If

            TeclaF1Pulsada = bAlmacenado

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "TeclaF1Pulsada")
            TeclaF1Pulsada = False
        End Try

    End Function

    ''' <summary>
    ''' Builds a clVentana and stores it in colVentanas under Nombre_Ventana. A name already present
    ''' makes Collection.Add throw; the message is shown and Nothing is returned.
    ''' </summary>
    Public Function AnadeVentanas(ByVal Nombre_Ventana As String, _
                                  ByVal Formulario_Ventana As Form, _
                                  ByVal Conexion As System.Data.Common.DbConnection, _
                                  ByVal SQLSelect As String, _
                                  ByVal SQLFrom As String, _
                                  ByVal SQLOrder As String, _
                                  ByVal SQLWhere As String, _
                                  ByVal CampoRetorno As String, _
                                  Optional ByVal TamanoColumnaAutomatico As Boolean = True, _
                                  Optional ByVal ControlTSDropDown As tsDropDown = Nothing) As clVentana


        AnadeVentanas = Nothing

        Try
            Dim clVent As New clVentana(Me, Nombre_Ventana, Formulario_Ventana, Conexion, SQLSelect, SQLFrom, SQLOrder, _
                                       SQLWhere, CampoRetorno, TamanoColumnaAutomatico, ControlTSDropDown)
            colVentanas.Add(clVent, Nombre_Ventana)
            AnadeVentanas = clVent

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "AnadeVentanas")
        End Try
    End Function

    ''' <summary>
    ''' While EstadoSI is emptying controls, no DespuesAsignarValor is raised. A
    ''' NullReferenceException from a handler is dropped without a message.
    ''' </summary>
    Private Sub Controles_Validated(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            If Not bLimpiandoPantalla Then

                RaiseEvent DespuesAsignarValor(sender)

            End If

        Catch ex As NullReferenceException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Controles_Validated")
        End Try
    End Sub

    Private Sub Controles_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            RaiseEvent TextChanged(sender, e)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Controles_TextChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Fills every column of Fila with a blank value except those listed in
    ''' ColumnasSinInicializacion.
    ''' </summary>
    Private Sub InicializaDr(ByVal Fila As DataRow)
        Dim vCol As DataColumn
        Dim sColumnasSinInicializacion As String

        Try
            ' Wrapping the list in pipes makes the test match whole names, case-insensitively.
            ' With "ID|FECHA", a column "Fecha" gives "|FECHA|" and is skipped, while "ID2" gives
            ' "|ID2|" and is filled.
            sColumnasSinInicializacion = "|" & ColumnasSinInicializacion.ToUpper & "|"
            For Each vCol In Fila.Table.Columns
                If Not sColumnasSinInicializacion.Contains("|" & vCol.ColumnName.ToUpper & "|") Then
                    Select Case vCol.DataType.ToString.ToUpper
                        ' Guid columns keep their value, DateTime becomes DBNull, Boolean and Byte
                        ' get False, String gets "", and any other type gets 0.
                        Case "SYSTEM.GUID"
                        Case "SYSTEM.DATETIME"
                            Fila(vCol) = DBNull.Value
                        Case "SYSTEM.BOOLEAN", "SYSTEM.BYTE"
                            Fila(vCol) = False
                        Case "SYSTEM.STRING"
                            Fila(vCol) = ""
                        Case Else
                            Fila(vCol) = 0
                    End Select
                End If
            Next vCol
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "InicializaDr")
        End Try
    End Sub


    ''' <summary>
    ''' The late-bound call hands the closed dropdown back to itself. The cursor moves only when
    ''' bMueveCursorDD was set, and the flag is cleared afterwards, so each request moves it once.
    ''' </summary>
    Private Sub tsDD_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            sender.LanzaVentanaCerrada(sender)
            If bMueveCursorDD Then
                MueveCursor()
            End If
            bMueveCursorDD = False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "tsDD_DropDownClosed")
        End Try
    End Sub

End Class
