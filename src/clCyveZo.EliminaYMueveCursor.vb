Imports System.Windows.Forms

Partial Public Class clCyveZo

    'INTERNO - ALMACENA LISTA DE TODOS LOS CONTROLES DEL TIPO MASCARMONETARIO
    'COMPROBAR SI DEBE PONER LAS LETRAS PULSADAS EN MAYÚSCULAS
    'CONTROL QUE TIENE EL FOCO
    'FORMULARIO QUE CONTIENE LA CABECERA/LINEA

    'ELIMINA EL REGISTRO ACTUAL
    Public Sub Elimina()
        Try
            'compruebo los permisos del usuario 
            If CompruebaPermisos(Permisos, Usuario, TiposPermisosEnum.Eliminar) = False Then
                Throw New System.Exception("No tiene permisos para eliminar registros de esta aplicación")
            End If

            ' Only a record in state "EXISTE" can be deleted. The permission check runs first, so
            ' a user without the right sees the refusal even when nothing is loaded.
            If Estado <> "EXISTE" Then Exit Sub
            'Disparamos el evento antes de eliminar, si el usuario pone CANCEL = true, cancelamos
            Dim bCancelar As Boolean
            ' This is raised before the confirmation box, so a handler that cancels stops the
            ' delete without the user being asked.
            RaiseEvent AntesDeEliminar(bCancelar)
            'si el usuario ha puesto cancel a true cancelamos
            If bCancelar = True Then Exit Sub

            If MsgBox("¿Está seguro de querer eliminar el registro?", MsgBoxStyle.YesNo, "¡Atención!") = vbNo Then
                Exit Sub
            End If
            If Estado = "EXISTE" Then
                Dim Linea As clLineas
                For i = 1 To colLineas.Count
                    Linea = colLineas.Item(i)
                    ' Commits any edit still pending in the line grid before its rows are marked
                    ' deleted.
                    frmFormulario.BindingContext(dsDatos, Linea.NombreTablaLineas).EndCurrentEdit()
                    ' Walks backwards, because deleting a line that was added and never saved
                    ' removes it from Rows and shifts the later indexes down.
                    For fila = dsDatos.Tables(Linea.NombreTablaLineas).Rows.Count - 1 To 0 Step -1
                        dsDatos.Tables(Linea.NombreTablaLineas).Rows(fila).Delete()
                        ' TSUpdate runs once, after the last row (index 0) is deleted, so all lines
                        ' are written in one call. A table with no lines skips it.
                        If fila = 0 Then
                            'Grabo solo al final
                            TSUpdate(Linea.adLineas, dsDatos, Linea.NombreTablaLineas, 20000)
                        End If
                    Next
                Next
                ' Lines are deleted and saved before the header, so the header is written only
                ' after its lines are gone. This assumes the record being deleted is row 0 of the
                ' header table.
                dsDatos.Tables.Item(sNombreTablaCabecera).Rows(0).Delete()
                TSUpdate(adCabecera, dsDatos, sNombreTablaCabecera, 20000)
            End If
            ' Reached only when every step succeeded. On any exception Estado keeps its value.
            Estado = "S/I"
        Catch ex As Exception
            ' A refused permission also ends up here as a message.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Elimina")
        End Try
    End Sub
    'ELIMINA LINEA ACTUAL
    Public Sub Elimina_Linea()
        Try
            'BUSCA NOMBRE TABLA
            If Ttag(cControlActivo.tag, "LIN") <> "" Then
                ' The value of the LIN tag is the key of the line object in colLineas.
                Dim Linea As clLineas = colLineas.Item(Ttag(cControlActivo.TAG, "LIN"))
                Linea.tdRejilla.EliminaLinea()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Elimina_Linea")
        End Try
    End Sub
    'PARA EL USUARIO: MUEVE EL CURSOR AL SIGUIENTE ELEMENTO,
    'COMPRUEBA TODO EL DERECHO, INCLUSO <IL>- SALTA A LINEA </LINE> SIGUIENTE O ALTA NUEVA.
    Public Sub MueveCursor()
        Try
            Dim iAvanzar As Integer = 1
            Dim bNoSumar As Boolean = True
            Dim sTablaRelacionada As String

            'Si es una linea  "<LIN>" |" <LINE> "
            If (clFuncionesGenericas.Ttag(cControlActivo.TAG, "LIN") <> "") Or _
               (clFuncionesGenericas.Ttag(cControlActivo.TAG, "LINE") <> "") Then
                If clFuncionesGenericas.Ttag(cControlActivo.TAG, "LINE") <> "" Then
                    If clFuncionesGenericas.Ttag(cControlActivo.tag, "TABREL") <> "" Then
                        ' Table choice priority is TABREL, then LINE, then LIN.
                        sTablaRelacionada = clFuncionesGenericas.Ttag(cControlActivo.TAG, "TABREL") 'busco el prioridad
                    Else
                        sTablaRelacionada = clFuncionesGenericas.Ttag(cControlActivo.TAG, "LINE")
                    End If
                Else
                    sTablaRelacionada = clFuncionesGenericas.Ttag(cControlActivo.TAG, "LIN")
                End If
                'UNA VEZ CONTROLADOS CASOS QUE SEAN TABLAS PADRE DE RELACION () O TABLAS CON SOLO UNA ACTUALIZACION PERMITIDA
                'Comparo tb por columna, para cuando acabo una fila, o pulso enter
                Dim rejActiva As TSRejilla = cControlActivo
                'Si enter, es cambio registro
                'o Si pulsan TAB y es el último registro o no se permite añadir FILAS y es la última COLUMNA, TAMBIÉN MUEVE
                If InStr("|" & rejActiva.CamposSinEnter & "|", "|" & rejActiva.Splits(0).DisplayColumns(rejActiva.Col).DataColumn.DataField & "|") <= 0 Or _
                   ((rejActiva.SelectedText = rejActiva.Splits(0).DisplayColumns(rejActiva.Col).DataColumn.Text) = True) Or Not (rejActiva.EditActive) Then
                    'Si en la última fila la columna activa tiene MAXLENGTH completo, entonces añade nueva fila automáticamente
                    '(si esta permitida la existencia y si no esta en MODO EDICION) 
                    If cControlActivo.AddNewMode <> C1.Win.C1TrueDBGrid.AddNewModeEnum.AddNewCurrent Then
                        bNoSumar = False
                        'AKI CUANDO SE AÑADE REGISTRO, EN CONTROL COL=-1 COL=colmin y row=0
                        'sin embargo cuando avanza linea col puede ser que sea la 0 o la 1, luego en la ultimacompu
                        ' tiene que entrar si en la última columna o var>=0
                        Try
                            ' At the last usual column the cursor wraps to the next row. When
                            ' adding rows is not allowed and this is the last row, focus leaves
                            ' the grid instead.
                            If cControlActivo.col = cControlActivo.ultimacolumnausual Then
                                'Cuando añado si el row es -1, salta a 0 , por tanto entrn ambas
                                If Not (rejActiva.AllowAddNew) And (cControlActivo.ROW = rejActiva.DataSource.tables(sTablaRelacionada).rows.count - 1) Then
                                    bNoSumar = True
                                Else
                                    'PASAR A LA PRIMERA COLUMNA 0 O 1 SEGÚN EL SPLIT SI NO HEMOS AÑADIDO FILA (esto es para sacar el row desde todos los split)
                                    'Y VOLVER A PASAR A LA PRIMERA FILA 
                                    cControlActivo.col = rejActiva.PrimeraColumnaUsual
                                    cControlActivo.row += 1
                                End If
                            Else 'sino a la siguiente
                                If Not rejActiva.AllowAddNew Then
                                    ' A grid that cannot add rows and shows none hands focus on to
                                    ' the next control.
                                    If rejActiva.VisibleRows = 0 Then bNoSumar = True
                                End If
                                If Not bNoSumar Then
                                    ' Skips columns listed in CamposNoUsuales or locked.
                                    ' bCancelarTeclaFuncion stops on the next column whatever it
                                    ' is.
                                    Do While True 'probamos con el siguiente control
                                        cControlActivo.col += 1
                                        'su al ultima columana en un split paso al siguiente si no esta locked
                                        If rejActiva.bCancelarTeclaFuncion = True Or Not ((InStr("|" & rejActiva.CamposNoUsuales & "|", "|" & rejActiva.Splits(0).DisplayColumns(rejActiva.Col).DataColumn.DataField & "|") > 0) Or (rejActiva.Splits(0).DisplayColumns(rejActiva.Col).Locked)) Then
                                            Exit Do
                                        End If
                                        'y lo haogo asi porque puede que tenga visible false en linea? prvoca buscar en campos no visibles, es muy lento
                                        If (cControlActivo.col >= cControlActivo.UltimacolumnaUsual) Then
                                            'Cuando añado si el row es -1, salta a 0 , por tanto entrn ambas
                                            If Not (rejActiva.AllowAddNew) And (cControlActivo.ROW = rejActiva.DataSource.tables(sTablaRelacionada).rows.count - 1) Then
                                                bNoSumar = True
                                                Exit Do
                                            Else
                                                'PASAR A LA PRIMERA COLUMNA 0 O 1 SEGÚN EL SPLIT SI NO HEMOS AÑADIDO FILA (esto es para sacar el row desde todos los split)
                                                'Y VOLVER A PASAR A LA PRIMERA FILA 
                                                cControlActivo.col = rejActiva.PrimeraColumnaUsual
                                                cControlActivo.row += 1
                                                Exit Do
                                            End If
                                        End If
                                    Loop
                                End If
                            End If
                        Catch ex As Exception
                            ' A grid error ends the move without changing focus.
                            Exit Sub
                        End Try
                    End If
                Else
                    'Cuando pulsa enter y se permite añadir FILAS, ponemos que Enter esta activo
                    rejActiva.EditActive = True
                    bNoSumar = False
                    rejActiva.SelectedText = vbCrLf
                End If
            End If
            If bNoSumar = True Then
                If bMayusculasPulsada = True Then 'si está pulsado mayus caundo mueve el cursor, a hacia atrás
                    iAvanzar = -1
                End If
                ' The IND tag is the control's 1-based position in colControles. A missing tag
                ' reads as 0. Example: IND "5" moving forward gives 6.
                Dim iIndex As Integer = Val(0 & clFuncionesGenericas.Ttag(cControlActivo.TAG, "IND"))
                iIndex = iIndex + iAvanzar
                If iIndex = 0 Then iIndex = iNumeroControles
                'comprobar si está en la colección ¿del frame donde está cabcliform.píso.pisocontroles? no en teoría
                'Si es mantenimiento es frmcliemaster.cliente.colcontroles (mejor comprobar, así que leemos visible)
                Dim bNoVisible As Boolean
                ' Skips controls marked USC=0 and labels. Outside "S/I", disabled controls are
                ' skipped too. If a control throws while being checked, it is taken as the target.
                Do While iIndex < iNumeroControles + 1 'por si salta más de una 
                    Try
                        bNoVisible = False
                        If Estado = "S/I" Then
                            If clFuncionesGenericas.Ttag(colControles.Item(iIndex).tag, "USC") = "0" Or colControles.Item(iIndex).GetType() Is GetType(Label) Then
                                bNoVisible = True 'USUALES CUANDO ESTOY EN S/I
                            Else
                                bNoVisible = False
                            End If
                        Else 'necesito q quede el && colControls.Item(iIndex), porq si esta locked
                            If clFuncionesGenericas.Ttag(colControles.Item(iIndex).tag, "USC") = "0" Or colControles.Item(iIndex).ENABLED = False Or colControles.Item(iIndex).GetType() Is GetType(Label) Then
                                bNoVisible = True 'SI NO HE USC en FICHAS SIEMPRE FICHA O NO TIENE usc <> CAMBIA DE FIcha
                            End If
                        End If
                    Catch ex As System.Exception
                    End Try
                    If bNoVisible Then iIndex = iIndex + iAvanzar Else Exit Do
                    If iIndex = 0 Then iIndex = iNumeroControles
                Loop
                'SI ES LAST - PASA POR EL PRIMERO
                If iNumeroControles = iIndex - 1 Then iIndex = 1
                'SI NO ES UN TABPAGE UTILIZA LA FUNCION DE FOCO - SI NO DA ERROR
                'antes de mover el foco ver si puede por while colCabeceraControles(iIndex).readonly=true leer anteriores o datecombo.enable=false
                If colControles.Item(iIndex).parent.GetType().ToString <> "System.Windows.Forms.TabPage" Then
                    Try
                        colControles.Item(iIndex).Focus()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Sub MueveCursor (focus)")
                    End Try
                Else 'SI ES UN TABPAGE
                    colControles.Item(iIndex).parent.parent.selectedtab = colControles.Item(iIndex).parent
                    colControles.Item(iIndex).Focus()
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Sub MueveCursor")
        End Try
    End Sub


End Class
