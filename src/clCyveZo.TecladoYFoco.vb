' Handles keyboard and focus events for the form. Function keys F1 to F12 map to the entries keyed
' "1" to "12" in colTeclasFuncion: key down draws an enabled entry flat as pressed feedback, and
' key up restores its style and passes the key number to Formulario_FPulsado. The Shift state is
' shared between the two key handlers through bMayusculasPulsada. Focus gain records the control
' in cControlActivo, calls IniciaVentana and may move a lines grid to its first cell. Members of
' colTeclasFuncion are late-bound, so enabled and FlatStyle are resolved at run time.
Imports cyvezo.DataDinamico
Imports MySql.Data.MySqlClient
Imports C1.Win.C1TrueDBGrid


Partial Public Class clCyveZo

    ''' <summary>
    ''' Key-down half of the pressed-button effect. Holding a key repeats this event, which only
    ''' reapplies the flat style.
    ''' </summary>
    Private Sub Formulario_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            ' Set here and cleared only in Formulario_KeyUp, so the flag is True for as long as
            ' Shift is held.
            If e.KeyCode = Keys.ShiftKey Then bMayusculasPulsada = True

            ' Each key reads its entry by string key. The Catch below discards any exception, so a
            ' failing lookup leaves the press with no effect.
            Select Case e.KeyCode
                Case Keys.F1
                    If colTeclasFuncion.Item("1").enabled Then colTeclasFuncion.Item("1").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F2
                    If colTeclasFuncion.Item("2").enabled Then colTeclasFuncion.Item("2").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F3
                    If colTeclasFuncion.Item("3").enabled Then colTeclasFuncion.Item("3").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F4
                    If colTeclasFuncion.Item("4").enabled Then colTeclasFuncion.Item("4").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F5
                    If colTeclasFuncion.Item("5").enabled Then colTeclasFuncion.Item("5").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F6
                    If colTeclasFuncion.Item("6").enabled Then colTeclasFuncion.Item("6").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F7
                    If colTeclasFuncion.Item("7").enabled Then colTeclasFuncion.Item("7").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F8
                    If colTeclasFuncion.Item("8").enabled Then colTeclasFuncion.Item("8").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F9
                    If colTeclasFuncion.Item("9").enabled Then colTeclasFuncion.Item("9").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F10
                    If colTeclasFuncion.Item("10").enabled Then colTeclasFuncion.Item("10").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F11
                    If colTeclasFuncion.Item("11").enabled Then colTeclasFuncion.Item("11").FlatStyle = System.Windows.Forms.FlatStyle.Flat
                Case Keys.F12
                    If colTeclasFuncion.Item("12").enabled Then colTeclasFuncion.Item("12").FlatStyle = System.Windows.Forms.FlatStyle.Flat
            End Select

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Key-up half. The action runs on release, so holding a function key does not repeat it.
    ''' </summary>
    Private Sub Formulario_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.ShiftKey
                    bMayusculasPulsada = False

                Case Keys.F1
                    ' Uses And, not AndAlso, so both sides are always evaluated. The style is
                    ' reset only for entries that are not ToolBarButton.
                    If colTeclasFuncion.Item("1").enabled And Not colTeclasFuncion.Item("1").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("1").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    ' Called whether or not the entry is enabled. The False argument is passed by
                    ' every key in this handler.
                    Formulario_FPulsado("1", sender, False)
                Case Keys.F2
                    If colTeclasFuncion.Item("2").enabled And Not colTeclasFuncion.Item("2").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("2").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("2", sender, False)
                Case Keys.F3
                    If colTeclasFuncion.Item("3").enabled And Not colTeclasFuncion.Item("3").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("3").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("3", sender, False)
                Case Keys.F4
                    If colTeclasFuncion.Item("4").enabled And Not colTeclasFuncion.Item("4").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("4").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("4", sender, False)
                Case Keys.F5
                    If colTeclasFuncion.Item("5").enabled And Not colTeclasFuncion.Item("5").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("5").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("5", sender, False)
                Case Keys.F6
                    If colTeclasFuncion.Item("6").enabled And Not colTeclasFuncion.Item("6").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("6").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("6", sender, False)
                Case Keys.F7
                    If colTeclasFuncion.Item("7").enabled And Not colTeclasFuncion.Item("7").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("7").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("7", sender, False)
                Case Keys.F8
                    If colTeclasFuncion.Item("8").enabled And Not colTeclasFuncion.Item("8").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("8").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("8", sender, False)
                Case Keys.F9
                    If colTeclasFuncion.Item("9").enabled And Not colTeclasFuncion.Item("9").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("9").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("9", sender, False)
                Case Keys.F10
                    If colTeclasFuncion.Item("10").enabled And Not colTeclasFuncion.Item("10").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("10").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("10", sender, False)
                Case Keys.F11
                    If colTeclasFuncion.Item("11").enabled And Not colTeclasFuncion.Item("11").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("11").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("11", sender, False)
                Case Keys.F12
                    If colTeclasFuncion.Item("12").enabled And Not colTeclasFuncion.Item("12").GetType Is GetType(System.Windows.Forms.ToolBarButton) Then colTeclasFuncion.Item("12").FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    Formulario_FPulsado("12", sender, False)

            End Select

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Empty handler. Losing focus does not clear cControlActivo, and Controles_GotFocus relies on
    ''' that for its same-control check.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub Controles_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub Controles_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The debugger steps over this handler because of its attribute.
        Try
            If Not IsNothing(cControlActivo) Then 'no hay alguno activo ya
                ' Controls are compared by name, so two controls with the same name count as one.
                ' Example: a grid is edited at row 5, focus goes to another window and comes back.
                ' cControlActivo is still the grid, so the method exits here, IniciaVentana is not
                ' called again, and the grid stays at row 5.
                If cControlActivo.name = sender.name Then Exit Sub 'es el mismo. nada
            End If

            ' The new control is recorded before IniciaVentana runs.
            cControlActivo = sender
            IniciaVentana(sender)

            ' Any result from Ttag other than an empty string for "LIN" marks the sender as a
            ' lines grid.
            Dim bEsRejillaLineas As Boolean = clFuncionesGenericas.Ttag(sender.TAG, "LIN") <> ""
            ' While bFPulsada is set, the grid keeps its current position.
            If bEsRejillaLineas And Not bFPulsada Then
                ' EditActive and AddNewMode are grid members. Moving away during an edit or a
                ' pending new row would interrupt it, so the position is kept in those cases.
                If Not (sender.EditActive Or sender.AddNewMode = AddNewModeEnum.AddNewPending) Then
                    ' Sets row 0 and column 0, which puts the cursor on the grid's first cell.
                    sender.ROW = 0
                    sender.COL = 0
                End If
            End If

        Catch ex As Exception
            ' Unlike the key handlers, errors here are shown, with the handler name as the title.
            ' This includes a "LIN"-tagged control that lacks the grid members.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Controles_GotFocus")
        End Try
    End Sub

End Class
