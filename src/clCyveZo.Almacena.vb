Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports cyvezo.clFuncionesGenericas

Partial Public Class clCyveZo

    ''' Las funciones y procedimiento que se codifiquen en registro
    ''' deben ser escritos en orden alfabético. Todos los parámetros de entrada
    ''' se pasan por valor y deben ser los primeros. Los parámetros de salida van a
    ''' la derecha de los parámetros de entrada.
#Region " Funciones Registro-Generales en la clase general (Comentario necesario) "

    '------------------------------------------------------------------------------------------
    '-   Procedimiento Almacena
    '------------------------------------------------------------------------------------------
    '-   Almacena el registro, según corresponda en Edición o en Nuevo
    '------------------------------------------------------------------------------------------
    Public Function Almacena(Optional ByVal LimpiaPantalla As Boolean = True, Optional ByVal Simulacion As Boolean = False) As Boolean
        ' Handlers of the Antes events set this to True to stop the save. One variable serves both
        ' cancel checks.
        Dim bCancelar As Boolean
        ' This starts False. If a DespuesDeAlmacenar handler leaves it True, the final change of
        ' Estado is skipped.
        Dim bGuarda As Boolean

        Try
            Dim loLineas As clLineas
            Dim sNombreCampo As String
            Dim i As Integer, s As Integer, j As Integer, l As Integer
            Dim sVal As String
            Dim sPrefijoCampoSiguiente As String, sPrefijoCampoSiguienteEspecial As String
            Dim drTemp1 As DataRow, drTemp2 As DataRow, drRegistroTmp As DataRow, drCabeceraSiguiente As DataRow

            ' Set to False first, so that a missing permission, whose exception lands in the outer
            ' Catch, returns False after the message.
            Almacena = False
            'Comprobar si hay permisos necesarios para almacenar
            If Estado = "NUEVO" Then
                If Not CompruebaPermisos(Permisos, Usuario, TiposPermisosEnum.Nuevos) Then
                    Throw New Exception("No tiene permisos para almacenar nuevos registros de esta aplicación")
                End If
            Else
                If Not CompruebaPermisos(Permisos, Usuario, TiposPermisosEnum.Modificar) Then
                    Throw New Exception("No tiene permisos para modificar registros de esta aplicación")
                End If
            End If

            sPrefijoCampoSiguiente = ""
            sPrefijoCampoSiguienteEspecial = ""
            ' Set to True here. Every failure path below sets it back to False before leaving.
            Almacena = True

            For i = 1 To colLineas.Count
                loLineas = colLineas(i)
                ' A grid that is still editing a cell or has a new row pending stops the save. The
                ' user is warned, the grid gets focus, and False is returned before any event is
                ' raised.
                If loLineas.tdRejilla.EditActive Or loLineas.tdRejilla.AddNewMode = C1.Win.C1TrueDBGrid.AddNewModeEnum.AddNewPending Then
                    ' When DescripcionLinea is empty, the message names the lines table instead.
                    If loLineas.tdRejilla.DescripcionLinea = "" Then
                        MsgBox("Aún tiene pendiente terminar la edición de " & loLineas.NombreTablaLineas, , "¡Atención!")
                    Else
                        MsgBox(loLineas.tdRejilla.DescripcionLinea & " en edición.", , "¡Atención!")
                    End If
                    loLineas.tdRejilla.Focus()
                    Almacena = False
                    Exit Function
                End If
            Next

            RaiseEvent AntesDeComprobarObligatorios(bCancelar, Simulacion)
            If bCancelar Then
                Almacena = False
                GoTo Salir
            End If

            For i = 1 To colControles.Count
                ' A BCO value containing O marks the field as required, unless bSinComprobaciones
                ' turns checks off. Only an empty Text fails, so a field holding spaces counts as
                ' filled.
                If InStr(Ttag(colControles(i).tag, "BCO"), "O") > 0 And Not bSinComprobaciones Then
                    If colControles(i).text = "" Then
                        sNombreCampo = Ttag(colControles(i).tag, "SOB")
                        If sNombreCampo = "" Then
                            ' An NBD starting with "N-E:" has those four characters cut off, so
                            ' "N-E:Importe" is reported as Importe.
                            If InStr(Ttag(colControles(i).tag, "NBD"), "N-E:") = 1 Then
                                MsgBox("El campo " & Mid(Ttag(colControles(i).tag, "NBD"), 5) & " es obligatorio", vbExclamation, "Atención")
                            Else
                                MsgBox("El campo " & Ttag(colControles(i).tag, "NBD") & " es obligatorio", vbExclamation, "Atención")
                            End If
                        Else
                            MsgBox("El campo " & sNombreCampo & " es obligatorio", vbExclamation, "Atención")
                        End If
                        ' The first empty required control ends the save, and the controls after
                        ' it are not checked.
                        Almacena = False
                        Exit Function
                    End If
                End If

                ' GE=S copies the control's text, after FEncS, into the header row.
                ' AsignaValorAFila runs with ActualizaCtrl False, so the control is not touched
                ' and DespuesAsignarValor does not fire.
                If Ttag(colControles(i).tag, "GE") = "S" Then
                    Call AsignaValorAFila(drCabeceraActual, Ttag(colControles(i).TAG, "NBD"), FEncS(colControles(i).TEXT, "", "", 197312220), True, False, True)
                End If
            Next
            ' Any failure in the header step, a concurrency error included, is handled here: a
            ' message, False, and a jump to Salir that skips the lines.
            Try 'Inserción de la cabecera
                RaiseEvent AntesDeAlmacenarCabecera(bCancelar, Simulacion)
                If bCancelar Then
                    Almacena = False
                    GoTo Salir
                End If

                ' Numbers are generated only for a new record outside simulation.
                If Not Simulacion And Estado = "NUEVO" Then
                    If sCampoSiguienteEspecial <> "" Then 'Comprobar últimos números
                        ' The handler must leave the wanted value in the header row, because the
                        ' number reported later is read straight from that field.
                        RaiseEvent AntesAlmacenarSiguienteEspecial()

                        sPrefijoCampoSiguienteEspecial = drCabeceraActual.Item(sCampoSiguienteEspecial)
                    End If

                    If sCampoSiguienteSerie <> "" Then 'Campo siguente con serie
                        sVal = Ttag(colControles(sCampoSiguienteSerie).tag, "CSEP")
                        If sVal = "" Then sVal = "/"

                        Do
                            ' The counter key is the SIGS tag, a dot and the control text before
                            ' the separator. With SIGS PED and text A/7, the key is PED.A and the
                            ' candidate is A/ followed by VAN, passed through rellena with the
                            ' LSIG width when LSIG is set.
                            drCabeceraSiguiente = Lee_Registro(bdConexion, "Constantesl", "COD=@pCOD", "VAN", 1, True, True, Nothing, New Dictionary(Of String, Object) From {{"@pCOD", Ttag(colControles(sCampoSiguienteSerie).TAG, "SIGS") & "." & colControles(sCampoSiguienteSerie).text.ToString.Split(sVal)(0)}})
                            If Ttag(colControles(sCampoSiguienteSerie).TAG, "LSIG") <> "" Then 'lleva longitud
                                sPrefijoCampoSiguienteEspecial = colControles(sCampoSiguienteSerie).text.ToString.Split(sVal)(0) & sVal & rellena("I", Trim(drCabeceraSiguiente.Item("VAN").ToString), Val(Ttag(colControles(sCampoSiguienteSerie).tag, "LSIG")), "0")
                            Else
                                sPrefijoCampoSiguienteEspecial = colControles(sCampoSiguienteSerie).text.ToString.Split(sVal)(0) & sVal & Trim(drCabeceraSiguiente.Item("VAN").ToString)
                            End If

                            ' The loop ends only when no header row already holds the candidate
                            ' value.
                            drTemp1 = Lee_Registro(bdConexion, sNombreTablaCabecera, sCampoSiguienteSerie & "=@pValor", "", 0, False, True, Nothing, New Dictionary(Of String, Object) From {{"@pValor", sPrefijoCampoSiguienteEspecial}})

                        Loop Until (drTemp1 Is Nothing)

                        ' The row gets the value once, after the loop has found one that is free.
                        drCabeceraActual.Item(sCampoSiguienteSerie) = sPrefijoCampoSiguienteEspecial
                    End If

                    If sCampoSiguiente <> "" Then 'Campo siguiente
                        sVal = Ttag(colControles(sCampoSiguiente).tag, "CSEP")
                        If sVal = "" Then sVal = "/"

                        Do
                            ' The code comes from the SIG tag. The prefix comes from a
                            ' PrefijoSiguienteEspecial handler when PSIGE is set, from the VAA of
                            ' the Constantesl row named by PSIG, or from nowhere, in which case no
                            ' separator is added either.
                            drCabeceraSiguiente = Lee_Registro(bdConexion, "Constantesl", "COD=""" & Ttag(colControles(sCampoSiguiente).TAG, "SIG") & """", "VAN", 1, True, True, Nothing)
                            If Ttag(colControles(sCampoSiguiente).TAG, "PSIGE") <> "" Then
                                'lleva prefijo que debe pedir el programador
                                RaiseEvent PrefijoSiguienteEspecial(sPrefijoCampoSiguiente) 'asks for this prefix
                                If Ttag(colControles(sCampoSiguiente).TAG, "LSIG") <> "" Then 'y longitud
                                    sPrefijoCampoSiguienteEspecial = Trim(sPrefijoCampoSiguiente) & sVal & rellena("I", Trim(drCabeceraSiguiente.Item("VAN").ToString), Val(Ttag(colControles(sCampoSiguiente).tag, "LSIG")), "0")
                                Else
                                    sPrefijoCampoSiguienteEspecial = Trim(sPrefijoCampoSiguiente) & sVal & Trim(drCabeceraSiguiente.Item("VAN").ToString)
                                End If
                            Else
                                If Ttag(colControles(sCampoSiguiente).TAG, "PSIG") <> "" Then
                                    drTemp2 = Lee_Registro(bdConexion, "Constantesl", "COD=""" & Ttag(colControles(sCampoSiguiente).TAG, "PSIG") & """", "", 0, False, True, Nothing)
                                    If Ttag(colControles(sCampoSiguiente).TAG, "LSIG") <> "" Then 'lleva prefijo y longitud
                                        ' With PSIG FAC, CSEP "-" and VAN 15, the candidate is the
                                        ' trimmed VAA of row FAC followed by -15.
                                        sPrefijoCampoSiguienteEspecial = Trim(drTemp2.Item("VAA").ToString) & sVal & rellena("I", Trim(drCabeceraSiguiente.Item("VAN").ToString), Val(Ttag(colControles(sCampoSiguiente).tag, "LSIG")), "0")
                                    Else
                                        sPrefijoCampoSiguienteEspecial = Trim(drTemp2.Item("VAA").ToString) & sVal & Trim(drCabeceraSiguiente.Item("VAN").ToString)
                                    End If
                                Else
                                    If Ttag(colControles(sCampoSiguiente).TAG, "LSIG") <> "" Then 'sólo lleva longitud
                                        sPrefijoCampoSiguienteEspecial = rellena("I", Trim(drCabeceraSiguiente.Item("VAN").ToString), Val(Ttag(colControles(sCampoSiguiente).tag, "LSIG")), "0")
                                    Else
                                        sPrefijoCampoSiguienteEspecial = Trim(drCabeceraSiguiente.Item("VAN").ToString)
                                    End If
                                End If
                            End If
                            ' Unlike the series branch, each candidate is written to the row
                            ' inside the loop, so the row holds the free one when the loop ends.
                            drCabeceraActual.Item(sCampoSiguiente) = sPrefijoCampoSiguienteEspecial

                            drRegistroTmp = Lee_Registro(bdConexion, sNombreTablaCabecera, sCampoSiguiente & "=@pValor", "", 0, False, True, Nothing, New Dictionary(Of String, Object) From {{"@pValor", sPrefijoCampoSiguienteEspecial}})

                        Loop Until (drRegistroTmp Is Nothing)
                    End If
                End If

                If Not Simulacion Then
                    ' The header is updated before any lines table, so a failure while saving the
                    ' lines leaves the header already saved.
                    TSUpdate(adCabecera, dsDatos, sNombreTablaCabecera, 20000)
                End If

                ' This event is raised in simulation too, so handlers must check Simulacion before
                ' acting.
                RaiseEvent DespuesDeAlmacenarCabecera(Simulacion)

            Catch ex As Exception
                MsgBox(ex.Message, vbExclamation, "Almacena")
                Almacena = False
                GoTo Salir
            End Try

            If Not Simulacion Then 'Asigno los fallback de datos
                For i = 1 To colLineas.Count
                    loLineas = colLineas.Item(i)
                    ' s restarts at zero for each lines table, so Orden counts from 1 in every
                    ' grid.
                    s = 0
                    For j = 0 To dsDatos.Tables(loLineas.NombreTablaLineas).Rows.Count - 1
                        If Estado = "NUEVO" Then
                            ' Deleted rows are skipped, because reading or writing a field of a
                            ' deleted DataRow throws.
                            If dsDatos.Tables(loLineas.NombreTablaLineas).Rows(j).RowState <> DataRowState.Deleted Then
                                ' For a new header, the CREC value from row 0 of the header table,
                                ' which already holds any generated number, goes into the CREL
                                ' column of each line that is not deleted.
                                dsDatos.Tables(loLineas.NombreTablaLineas).Rows(j).Item(clFuncionesGenericas.Ttag(loLineas.tdRejilla.Tag, "CREL")) = dsDatos.Tables(sNombreTablaCabecera).Rows(0).Item(clFuncionesGenericas.Ttag(loLineas.tdRejilla.Tag, "CREC"))
                            End If
                        End If

                        ' Rows are numbered in table order: rows A, B (deleted) and C get 1,
                        ' nothing and 2.
                        If loLineas.tdRejilla.CampoOrden.Trim <> "" Then
                            If dsDatos.Tables(loLineas.NombreTablaLineas).Rows(j).RowState <> DataRowState.Deleted Then
                                s = s + 1
                                dsDatos.Tables(loLineas.NombreTablaLineas).Rows(j).Item(loLineas.tdRejilla.CampoOrden.Trim) = s
                            End If
                        End If

                        ' In each row that is not deleted, every string column holding DBNull is
                        ' set to an empty string.
                        For l = 0 To dsDatos.Tables(loLineas.NombreTablaLineas).Columns.Count - 1
                            If (dsDatos.Tables(loLineas.NombreTablaLineas).Columns(l).DataType.ToString.ToUpper = "SYSTEM.STRING") Then
                                If (dsDatos.Tables(loLineas.NombreTablaLineas).Rows(j).RowState <> DataRowState.Deleted) Then
                                    If IsDBNull(dsDatos.Tables(loLineas.NombreTablaLineas).Rows(j).Item(l)) Then
                                        dsDatos.Tables(loLineas.NombreTablaLineas).Rows(j).Item(l) = ""
                                    End If
                                End If
                            End If
                        Next
                    Next
                Next
            End If

            For i = 1 To colLineas.Count
                loLineas = colLineas(i)
                Try 'Inserción de las líneas
                    ' A grid marked NoActualizarBD gets neither the lines events nor an update.
                    If loLineas.tdRejilla.NoActualizarBD = False Then 'Cuando la rejilla no tiene como source navegante no actualizamos
                        RaiseEvent AntesDeAlmacenarLineas(dsDatos.Tables(loLineas.NombreTablaLineas), Simulacion)

                        If Not Simulacion Then
                            TSUpdate(loLineas.adLineas, dsDatos, loLineas.NombreTablaLineas, 20000)
                        End If

                        RaiseEvent DespuesDeAlmacenarLineas(dsDatos.Tables(loLineas.NombreTablaLineas), Simulacion)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message, vbCritical, "Error Almacena")
                    Almacena = False
                    GoTo Salir
                End Try
            Next

            ' Chooses the field that holds the generated value. When several are set, Especial
            ' wins over Serie and Serie over Siguiente, because each later assignment overwrites
            ' the earlier one.
            sVal = ""
            If sCampoSiguiente <> "" Then sVal = sCampoSiguiente
            If sCampoSiguienteSerie <> "" Then sVal = sCampoSiguienteSerie
            If sCampoSiguienteEspecial <> "" Then sVal = sCampoSiguienteEspecial

            If Estado = "NUEVO" And sVal <> "" And Not Simulacion Then
                ' A difference means the stored value is not what the control shows. Only when the
                ' screen is kept does the control take the value and each grid get refilled by it.
                If colControles(sVal).text <> sPrefijoCampoSiguienteEspecial Then
                    If Not LimpiaPantalla Then
                        If colControles(sVal).GetType.ToString.ToUpper = "CYVEZO.TSDROPDOWN" Then
                            ' A TSDROPDOWN gets the value through VALUE, and any other control
                            ' through TEXT.
                            colControles(sVal).VALUE = sPrefijoCampoSiguienteEspecial
                        Else
                            colControles(sVal).TEXT = sPrefijoCampoSiguienteEspecial
                        End If

                        For i = 1 To colLineas.Count
                            loLineas = colLineas.Item(i)
                            dsDatos.Tables(loLineas.NombreTablaLineas).Clear()
                            If loLineas.tdRejilla.CadenaSQL = "" Then
                                ' The filter column is the NBD field of the numbering control. A
                                ' CadenaSQL without WHERE gets one, and one containing WHERE
                                ' anywhere gets the condition appended with AND.
                                loLineas.adLineas.SelectCommand.CommandText = "SELECT * FROM " & loLineas.NombreTablaLineasBD & " WHERE " & Ttag(colControles(sVal).TAG, "NBD") & "=@pEnlaceCabecera;"
                            Else
                                If InStr(loLineas.tdRejilla.CadenaSQL.ToUpper, "WHERE") = 0 Then
                                    loLineas.adLineas.SelectCommand.CommandText = loLineas.tdRejilla.CadenaSQL & " WHERE " & Ttag(colControles(sVal).TAG, "NBD") & "=@pEnlaceCabecera;"
                                Else
                                    loLineas.adLineas.SelectCommand.CommandText = loLineas.tdRejilla.CadenaSQL & " AND " & Ttag(colControles(sVal).TAG, "NBD") & "=@pEnlaceCabecera;"
                                End If
                            End If
                            EstableceParametro(loLineas.adLineas.SelectCommand, "@pEnlaceCabecera", colControles(sVal).TEXT)

                            TSFill(loLineas.adLineas, dsDatos, loLineas.NombreTablaLineas, 20000)

                            If IsNothing(loLineas.tdRejilla.ComandoActualizar) Then
                                ' The command builder is rebuilt only when the grid has no
                                ' ComandoActualizar of its own.
                                loLineas.coComandoLinea = NuevoCommandBuilder(loLineas.adLineas, "")
                            End If
                            ' The grid binds through the relation named header table, underscore,
                            ' lines table (H.H_L for header H and lines table L), which must exist
                            ' in dsDatos.
                            loLineas.tdRejilla.SetDataBinding(dsDatos, sNombreTablaCabecera & "." & sNombreTablaCabecera & "_" & loLineas.NombreTablaLineas, True)
                        Next
                    End If
                End If

                ' If the control's TEXT was just set, the two texts now match, so this message
                ' mainly appears when LimpiaPantalla is True.
                If colControles(sVal).text <> sPrefijoCampoSiguienteEspecial Then
                    MsgBox("El registro ha sido guardado con el valor: " & sPrefijoCampoSiguienteEspecial)
                End If
            End If

            RaiseEvent DespuesDeAlmacenar(bGuarda, Simulacion)

            If Not Simulacion And Not LimpiaPantalla Then
                ' Reloads the header by its sCampoIndice value, so drCabeceraActual and the grids
                ' show the stored record.
                adCabecera.SelectCommand.CommandText = sSqlCabecera & " WHERE " & sCampoIndice & "=@pValorClave;"
                EstableceParametro(adCabecera.SelectCommand, "@pValorClave", drCabeceraActual.Item(sCampoIndice).ToString)
                ' Constraints are off while parent and child tables are cleared and refilled.
                ' Turning them back on at the end checks every table again and throws if any row
                ' breaks a relation.
                dsDatos.EnforceConstraints = False
                dsDatos.Tables(sNombreTablaCabecera).Clear()
                TSFill(adCabecera, dsDatos, sNombreTablaCabecera, 20000)
                ' Assumes the reload returned the row. An empty result throws and ends in the
                ' outer Catch.
                drCabeceraActual = dsDatos.Tables(sNombreTablaCabecera).Rows(0)
                For i = 1 To colLineas.Count
                    loLineas = colLineas.Item(i)
                    dsDatos.Tables(loLineas.NombreTablaLineas).Clear()

                    If loLineas.tdRejilla.CadenaSQL = "" Then
                        ' With CadenaOrder "ORDER BY Orden" and CREL Numero, the text ends "WHERE
                        ' Numero=@pEnlaceCabecera ORDER BY Orden;".
                        loLineas.adLineas.SelectCommand.CommandText = "SELECT * FROM " & loLineas.NombreTablaLineasBD & " WHERE " & Ttag(loLineas.tdRejilla.Tag, "CREL") & "=@pEnlaceCabecera " & loLineas.tdRejilla.CadenaOrder & ";"
                    Else
                        If InStr(loLineas.tdRejilla.CadenaSQL.ToUpper, "WHERE") = 0 Then
                            loLineas.adLineas.SelectCommand.CommandText = loLineas.tdRejilla.CadenaSQL & " WHERE " & Ttag(loLineas.tdRejilla.Tag, "CREL") & "=@pEnlaceCabecera " & loLineas.tdRejilla.CadenaOrder & ";"
                        Else
                            loLineas.adLineas.SelectCommand.CommandText = loLineas.tdRejilla.CadenaSQL & " AND " & Ttag(loLineas.tdRejilla.Tag, "CREL") & "=@pEnlaceCabecera " & loLineas.tdRejilla.CadenaOrder & ";"
                        End If
                    End If
                    EstableceParametro(loLineas.adLineas.SelectCommand, "@pEnlaceCabecera", drCabeceraActual.Item(clFuncionesGenericas.Ttag(loLineas.tdRejilla.Tag, "CREC")).ToString)
                    ' The grid gets a call with the adapter and the dataset before and after the
                    ' fill.
                    loLineas.tdRejilla.LanzaAntesFill(loLineas.adLineas, dsDatos)
                    TSFill(loLineas.adLineas, dsDatos, loLineas.NombreTablaLineas, 20000)

                    loLineas.tdRejilla.LanzaDespuesFill(loLineas.adLineas, dsDatos)
                Next
                dsDatos.EnforceConstraints = True
            End If
            ' Only a real save with bGuarda still False changes Estado: S/I when the screen is
            ' cleared, EXISTE when the record stays loaded.
            If bGuarda = False And Not Simulacion Then
                If LimpiaPantalla Then
                    Estado = "S/I"
                Else
                    Estado = "EXISTE"
                End If
            End If

        Catch Exc As System.Data.DBConcurrencyException ' captura alguna excepcion de concurrencia
            ' The message adds the name of the table that holds the conflicting row.
            MsgBox(Exc.Message & vbNewLine & Exc.Row.Table.TableName, vbExclamation, "Error de concurrencia en Almacena")
            Almacena = False
        Catch Exc As Exception 'Si no, muestra el mensaje de error
            MsgBox(Exc.Message, vbExclamation, "Almacena")
            Almacena = False
        Finally

        End Try

' Every GoTo Salir lands here with Almacena already False, which skips DespuesDeAlmacenar and the
' Estado change.
Salir:
    End Function

#End Region

End Class
