Partial Public Class clCyveZo

#Region "Propiedades"

    '----------------------------------------
    'Propiedades de la clase
    '----------------------------------------


#Region "    Propiedad bdConexion"

    '----------------------------------------
    '   Bases de datos
    '----------------------------------------



#End Region
#Region "    Propiedad sEstado"

    '----------------------------------------
    '   Estado de la cabecera la clase: S/I EXISTE NUEVO 
    '----------------------------------------

    ''' <summary>
    ''' Setting the state relocks the form. "EXISTE" and "NUEVO" apply the BCO tag rules to controls
    ''' and function keys. Any other value only relabels the status control. Exceptions are shown in
    ''' a message box rather than thrown to the caller.
    ''' </summary>
    Public Property Estado() As String
        Get
            Return sEstado
        End Get
        Set(ByVal Valor As String)

            Try

                ' The field is stored before the form is updated. If a later step throws, Estado
                ' still returns the new value even though the form was only partly updated.
                sEstado = Valor
                Select Case sEstado
                    Case "S/I" ' Estado sin inicializar. Ninguna base de datos está definida
                        EstadoSI()
                    Case "EXISTE"
                        ' forzar la comprobacion de las restricciones en caso de almacenar
                        Try
                            ' Turning constraints on can throw if the loaded rows already break a
                            ' constraint. The local Try lets the form still switch to "EXISTE".
                            dsDatos.EnforceConstraints = True
                        Catch ex As Exception
                            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error de restricciones de registros")
                        End Try

                        ' modificar el aspecto del formulario segun su estado actual: Existe            
                        '----------------------------------------------
                        ctrlEstado.Text = "Estado: Existe"
                        ' Collection is 1-based, so the loop runs from 1 to Count.
                        For i = 1 To colControles.Count
                            ' Only controls whose tag has an NBD value are locked or unlocked.
                            ' Grids are also handled below whatever their tag holds.
                            If clFuncionesGenericas.Ttag(colControles(i).tag, "NBD") <> "" Then
                                ' las etiquetas control: checkbox y combo con "Estado existe=true"                                
                                Select Case colControles(i).GetType.ToString.ToUpper
                                    ' Both sides are uppercased, so the type-name match ignores
                                    ' case. CheckBoxes and grids are locked through Enabled. Other
                                    ' controls are locked through ReadOnly. These members are
                                    ' late-bound, so a control without them throws.
                                    Case "System.Windows.Forms.CheckBox".ToUpper, _
                                    "CyveZo.TSRejilla".ToUpper

                                        ' In "EXISTE", a BCO value containing "N" or "n" locks the
                                        ' control. For example, "Sn" locks it.
                                        If InStr(clFuncionesGenericas.Ttag(colControles(i).tag, "BCO"), "N") > 0 Or _
                                        InStr(clFuncionesGenericas.Ttag(colControles(i).tag, "BCO"), "n") > 0 Then
                                            colControles(i).enabled = False
                                        Else
                                            colControles(i).enabled = True
                                        End If


                                    ' Labels are left unchanged.
                                    Case "System.Windows.Forms.Label".ToUpper
                                    Case Else
                                        ' resto de controles "Estado existe=FALSE"
                                        If InStr(clFuncionesGenericas.Ttag(colControles(i).tag, "BCO"), "N") > 0 Or _
                                        InStr(clFuncionesGenericas.Ttag(colControles(i).tag, "BCO"), "n") > 0 Then
                                            ' simbolo N mayusculas | n minusculas
                                            colControles(i).readonly = True
                                        Else
                                            colControles(i).readonly = False
                                        End If
                                End Select


                            End If

                            ' Grids get bImpedirModificaciones cleared in every state branch,
                            ' whether or not they have an NBD tag.
                            If colControles(i).GetType.ToString.ToUpper = "CyveZo.TSRejilla".ToUpper Then
                                ' las rejillas no tienen eventos y deben habilitarse 
                                colControles(i).bImpedirModificaciones = False
                            End If
                        Next

                        ' recorrido de las teclas de funciones
                        ' ------------------------------------
                        If sCampoSiguiente <> "" Or sCampoSiguienteEspecial <> "" Or sVentanaSerie <> "" Then
                            ' modificar el texto de la clave f1 de almacenar
                            ' ---------------------------------------------
                            Try
                                ' The key is looked up by the string "1", not by position. If no
                                ' such key exists, the exception is swallowed.
                                If colTeclasFuncion.Item("1").GetType() Is GetType(ToolBarButton) = False Then
                                    colTeclasFuncion.Item("1").text = "Almacenar (F1)"
                                End If

                            Catch ex As Exception


                            End Try
                        End If


                        For i = 1 To colTeclasFuncion.Count

                            ' A key counts as the store key when ACC is "ALMACENA", or when ACC is
                            ' empty and FUN is "1". Toolbar buttons are left out and never get
                            ' their Text changed. And/Or do not short-circuit, so every Ttag call
                            ' is evaluated.
                            If colTeclasFuncion.Item(i).GetType() Is GetType(ToolBarButton) = False And _
                               (clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "ALMACENA" Or _
                               (clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "" And clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "FUN") = "1")) Then

                                colTeclasFuncion.Item(i).text = "Almacenar (F1)"
                            Else
                                ' A non-store key takes the store tooltip and image only when the
                                ' form has a next field, a special next field or a series window,
                                ' and the key has an IMGA tag.
                                If ((sCampoSiguiente <> "" Or sCampoSiguienteEspecial <> "" Or sVentanaSerie <> "") And _
                                    clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).TAG, "IMGA") <> "") Then
                                    ' pasa las teclas de almacenar como las configuradas si tiene alguna autonumerica
                                    colTeclasFuncion.Item(i).tooltiptext = "Almacenar (F1)"
                                    ' Val reads leading digits and gives 0 for non-numeric text.
                                    ' For example, "3x" gives 3 and "x" gives 0.
                                    colTeclasFuncion.Item(i).IMAGEINDEX = Val(clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "IMGA"))

                                End If

                            End If
                            ' In "EXISTE" every function key is enabled, including delete keys.
                            colTeclasFuncion.Item(i).enabled = True
                        Next

                    ' Here the EnforceConstraints call has no local Try. A constraint error jumps
                    ' to the outer Catch, which skips all control and key updates and the event.
                    Case "NUEVO"
                        '' forzar la deteccion de restricciones cuando se almacene                    
                        dsDatos.EnforceConstraints = True

                        '' modificar el aspecto del formulario segun su estado actual                               
                        '' ------------------
                        ctrlEstado.Text = "Estado: Nuevo"
                        '' habilitar el formulario y quitar la modalidad de sólo lectura
                        For i = 1 To colControles.Count

                            If clFuncionesGenericas.Ttag(colControles(i).tag, "NBD") <> "" Then
                                Select Case colControles(i).GetType.ToString.ToUpper
                                    Case "System.Windows.Forms.CheckBox".ToUpper, _
                                    "CyveZo.TSRejilla".ToUpper
                                        ' An "N" in either case disables a checkbox or grid, as in
                                        ' "EXISTE".
                                        If InStr(clFuncionesGenericas.Ttag(colControles(i).tag, "BCO").ToUpper, "N") > 0 Then
                                            colControles(i).enabled = False
                                        Else
                                            colControles(i).enabled = True
                                        End If

                                    Case "System.Windows.Forms.Label".ToUpper
                                    Case Else
                                        '' resto de controles 
                                        If InStr(clFuncionesGenericas.Ttag(colControles(i).tag, "BCO").ToUpper, "N") > 0 Then ' 'n'
                                            colControles(i).readonly = True
                                        Else
                                            colControles(i).readonly = False
                                        End If
                                End Select

                            End If
                            If colControles(i).GetType.ToString.ToUpper = "CyveZo.TSRejilla".ToUpper Then
                                '' las rejillas no tienen eventos y deben habilitarse 
                                colControles(i).bImpedirModificaciones = False
                            End If
                        Next



                        ' recorrido de las teclas de funciones
                        ' -----------------------------------

                        For i = 1 To colTeclasFuncion.Count


                            If (colTeclasFuncion.Item(i).GetType() Is GetType(ToolBarButton) = False) And _
                                (clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "ALMACENA" Or _
                                (clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "" And _
                                 clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "FUN") = "1")) Then
                                colTeclasFuncion.Item(i).text = "Almacenar (F1)"
                            Else
                                If (sCampoSiguiente <> "" Or sCampoSiguienteEspecial <> "" Or sVentanaSerie <> "") And _
                                (clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).TAG, "IMGA") <> "") Then
                                    ' si el código se ha fijado en la propiedad. Pasan las teclas de almacenar como el code
                                    colTeclasFuncion.Item(i).tooltiptext = "Almacenar (F1)"
                                    colTeclasFuncion.Item(i).IMAGEINDEX = Val(clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "IMGA"))
                                End If

                            End If


                            ' The key is enabled first and then disabled again if it is a delete
                            ' key. Keep this order so that delete stays off for a new record.
                            colTeclasFuncion.Item(i).enabled = True
                            ' A key counts as a delete key when ACC is "ELIMINA" or its NOM is
                            ' "ELIMINAFICHA" in any case.
                            If clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).tag, "ACC") = "ELIMINA" Or _
                            clFuncionesGenericas.Ttag(colTeclasFuncion.Item(i).TAG, "NOM").ToUpper = "ELIMINAFICHA" Then
                                colTeclasFuncion.Item(i).enabled = False
                            End If

                        Next
                    ' An unknown state is shown as raw text, and controls and keys keep their
                    ' current settings.
                    Case Else
                        ctrlEstado.Text = sEstado
                End Select

                ' This is raised only when no exception reached the outer Catch. A failure while
                ' updating the form leaves listeners unaware of the new state.
                RaiseEvent EstadoCambiado()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Estado")
            End Try
        End Set

    End Property


#End Region
#Region "    Propiedad sColumnasSinInicializacion"

    '----------------------------------------
    '   Columnas que no se inicializan
    '----------------------------------------

    Public Property ColumnasSinInicializacion() As String
        Get
            Return sColumnasSinInicializacion
        End Get
        Set(ByVal Valor As String)
            sColumnasSinInicializacion = Valor
        End Set
    End Property

#End Region
#Region "    Propiedad Conexion"

    '----------------------------------------
    '   Cadena de conexion de la base de datos
    '----------------------------------------
    Public Property Conexion() As String
        Get
            ' bdConexion must be assigned before this is read or set. Otherwise access fails with
            ' a NullReferenceException.
            Return bdConexion.ConnectionString
        End Get
        Set(ByVal Valor As String)
            bdConexion.ConnectionString = Valor
        End Set
    End Property

#End Region
#Region "    Propiedad sTipo"

    '----------------------------------------
    '   Tipo de la clase
    '----------------------------------------

    Friend Property Tipo() As String
        Get
            Return sTipo
        End Get
        Set(ByVal Valor As String)
            sTipo = Valor
        End Set
    End Property

#End Region
#Region "    Propiedad sSqlCabecera"

    '----------------------------------------
    '   Sql de la cabecera
    '----------------------------------------

    ''' <summary>
    ''' This is the default property, so an instance can be indexed by a header table name.
    ''' </summary>
    Default Public Property SqlCabecera(ByVal NombreTablaCabecera As String) As String
        Get
            Return sSqlCabecera
        End Get
        Set(ByVal Valor As String)
        End Set
    End Property

#End Region
#Region "    Propiedad dsDatos"

#End Region
#Region "    Propiedad colControles"

    '----------------------------------------
    '   Controles del formulario
    '----------------------------------------



#End Region
#Region "    Propiedad colTeclasFuncion"

    '----------------------------------------
    '   Controles del formulario
    '----------------------------------------


#End Region
#Region "    Propiedad ctrlEstado"

    '----------------------------------------
    '   Control que indica el estado de la cabecera de la clase: S/I EXISTE NUEVO 
    '----------------------------------------

#End Region
#Region "    Propiedad sCampoSiguiente"

    '----------------------------------------
    '   Identifica el elemento del formulario que recibe el foco al pulsar intro o flech rigth
    '----------------------------------------

#End Region
#Region "    Propiedad sCampoSiguienteEspecial"

    '----------------------------------------
    '   Identifica el control al que se traspasa el contenido del X del campo al almacenar
    '----------------------------------------
#End Region
#Region "    Propiedad sVentanaSerie"

    '----------------------------------------
    '   El formulario no tiene campo de la clave primaria y se abre automaticamente
    '   cuando se almacena la cabecera
    '----------------------------------------
#End Region

#End Region

End Class
