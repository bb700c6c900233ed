''' <summary>
''' The tests check how clCyveZo.AsignaValorAFila moves values between a DataRow and each kind of
''' control it writes (check box, numeric editor, tsDropDown, text box, date editor, and a text box
''' over a byte column), and how tsDropDown answers the keyboard. The nested Formulario attaches a
''' clCyveZo in S/I to controls tagged with Pedidos columns. Tests build rows from its dsDatos table
''' or load P1 through FormularioPedido. As the calls show, the flags choose whether the row is
''' written from a control, the control is written from a value, and whether DespuesAsignarValor is
''' raised.
''' </summary>
Public Class PruebasCampos

    ''' <summary>A host form with one control of each kind AsignaValorAFila writes.</summary>
    Private Class Formulario
        Inherits Form
        Public chk As New CheckBox With {.Name = "chk", .Tag = "NBD:Urgente|IND:1"}
        Public num As New C1.Win.C1Input.C1NumericEdit With {.Name = "num", .Tag = "NBD:Importe|IND:2"}
        Public dd As New tsDropDown With {.Name = "dd", .Tag = "NBD:Cliente|IND:3|ENTER:E"}
        Public txt As New TextBox With {.Name = "txt", .Tag = "NBD:Notas|IND:4"}
        Public fecha As New TextBox With {.Name = "fecha", .Tag = "NBD:Fecha|IND:5"}
        Public datos As New TextBox With {.Name = "datos", .Tag = "NBD:Datos|IND:6"}
        ''' <summary>
        ''' The list is kept as a field so tests can close the dropdown directly through
        ''' CloseDropDown.
        ''' </summary>
        Public lista As New C1.Win.C1Input.DropDownForm
        Public Cab As clCyveZo

        Public Sub New()
            KeyPreview = True
            Dim y As Integer = 5
            For Each c As Control In New Control() {New Label With {.Name = "Estado"}, chk, num, dd, txt, fecha, datos}
                c.Top = y : y += 25
                Controls.Add(c)
            Next
            dd.DropDownForm = lista
            Cab = New clCyveZo(Me, "Pedidos", Conexion())
            Cab.Estado = "S/I"
        End Sub
    End Class

    <Fact>
    Public Sub AsignaValorAFilaEscribeFilaYControl()
        EnUi(Sub()
                 Dialogos.Limpia()
                 Dim f As New Formulario
                 f.Show()
                 Bombea()
                 Dim c As clCyveZo = f.Cab
                 ' NewRow gives a detached row with the Pedidos columns, so the writes touch no
                 ' stored record.
                 Dim fila As DataRow = c.dsDatos.Tables("Pedidos").NewRow()
                 Dim avisados As New List(Of Object)
                 AddHandler c.DespuesAsignarValor, Sub(x) avisados.Add(x)
                 ' Check box both ways.
                 c.AsignaValorAFila(fila, "Urgente", True, False, True)
                 Assert.True(f.chk.Checked)
                 f.chk.Checked = False
                 ' Passing the control itself writes the row from its state.
                 c.AsignaValorAFila(fila, "Urgente", f.chk, True, False)
                 Assert.Equal(False, fila("Urgente"))
                 ' Numeric editor.
                 f.num.Value = 12.5D
                 c.AsignaValorAFila(fila, "Importe", f.num, True, False)
                 Assert.Equal(12.5D, fila("Importe"))
                 ' This call writes only the control, and its last False keeps the event from
                 ' being raised.
                 c.AsignaValorAFila(fila, "Importe", 3.25D, False, True, False)
                 Assert.Equal(3.25D, f.num.Value)
                 ' A dropdown that shows a special value stores and takes the hidden real value.
                 f.dd.MostrarValorEspecial = True
                 f.dd.ValorRealOculto = "C1"
                 ' With MostrarValorEspecial set, the row takes ValorRealOculto rather than the
                 ' displayed text.
                 c.AsignaValorAFila(fila, "Cliente", f.dd, True, False)
                 Assert.Equal("C1", fila("Cliente"))
                 Dim especial As Object = Nothing
                 AddHandler f.dd.FormatoEspecial, Sub(x) especial = x
                 ' Writing the control sets the hidden value and raises FormatoEspecial with it.
                 c.AsignaValorAFila(fila, "Cliente", "C2", False, True, False)
                 Assert.Equal("C2", f.dd.ValorRealOculto)
                 Assert.Equal("C2", especial)
                 ' Text, and "HOY" into a date column.
                 c.AsignaValorAFila(fila, "Notas", "hola")
                 Assert.Equal("hola", fila("Notas"))
                 Assert.Equal("hola", f.txt.Text)
                 c.AsignaValorAFila(fila, "Fecha", "HOY", True, False)
                 ' Only the date part is compared, because the stored value is taken at call time
                 ' and may carry a time.
                 Assert.Equal(Date.Today, CDate(fila("Fecha")).Date)
                 ' A byte column keeps the text as bytes, and gives it back.
                 fila("Datos") = New Byte() {}
                 f.datos.Text = "abc"
                 c.AsignaValorAFila(fila, "Datos", f.datos, True, False)
                 ' The text is stored as UTF-16 bytes, so "abc" becomes six bytes.
                 Assert.Equal(Text.Encoding.Unicode.GetBytes("abc"), CType(fila("Datos"), Byte()))
                 f.datos.Text = ""
                 c.AsignaValorAFila(fila, "Datos", fila("Datos"), False, True, False)
                 Assert.Equal("abc", f.datos.Text)
                 ' Only calls that update the control and ask for it raise the event.
                 Assert.Equal({CObj(f.chk), f.txt}, avisados.ToArray())
                 ' A value that does not fit the column is an error with the original inside.
                 Dim ex = Assert.ThrowsAny(Of Exception)(Sub() c.AsignaValorAFila(fila, "Fecha", "no es fecha", True, False))
                 Assert.NotNull(ex.InnerException)
             End Sub)
    End Sub

    <Fact>
    Public Sub EditorDeFechasCargaAsignaYAlmacena()
        ' The stored date carries a time, so the load is checked to keep hours, minutes and
        ' seconds.
        Sql("DELETE FROM Pedidos", "DELETE FROM PedidoLineas", "INSERT INTO Pedidos (Numero, Cliente, Fecha) VALUES ('P1','C1','2024-03-09 08:07:06')")
        EnUi(Sub()
                 Dialogos.Limpia()
                 Dim fecha As New C1.Win.C1Input.C1DateEdit With {.Name = "fecha", .Tag = "NBD:Fecha|IND:7", .Location = New Point(300, 30)}
                 Dim f As New FormularioPedido(Extra:=fecha)
                 f.Show()
                 Bombea()
                 f.Escribe(f.txtNumero, "P1")
                 f.Enfoca(f.txtCliente)
                 Assert.Equal(New Date(2024, 3, 9, 8, 7, 6), fecha.Value)
                 Dim c As clCyveZo = f.Cabecera
                 ' drCabeceraActual is the row loaded for P1, so these calls write only the
                 ' editor.
                 c.AsignaValorAFila(c.drCabeceraActual, "Fecha", New Date(2025, 1, 2), False, True, False)
                 Assert.Equal(New Date(2025, 1, 2), fecha.Value)
                 c.AsignaValorAFila(c.drCabeceraActual, "Fecha", "HOY", False, True, False)
                 Assert.Equal(Date.Today, CDate(fecha.Value).Date)
                 ' The date is typed as the current culture's text, as a user would.
                 f.Escribe(fecha, New Date(2025, 6, 7).ToString())
                 f.Enfoca(f.txtCliente)
                 ' F1 stores the loaded record, and the state then returns to S/I.
                 Tecla(Keys.F1)
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        Assert.Equal(New Date(2025, 6, 7), CDate(Valor("SELECT Fecha FROM Pedidos WHERE Numero='P1'")))
    End Sub

    <Fact>
    Public Sub DesplegableDesdeElTeclado()
        EnUi(Sub()
                 Dialogos.Limpia()
                 Dim f As New Formulario
                 f.Show()
                 Bombea()
                 Dim dd As tsDropDown = f.dd
                 dd.Focus()
                 Bombea()
                 ' Enter never opens it; with AbrirAlPresionarTecla any other key does.
                 dd.AbrirAlPresionarTecla = True
                 ' The character is sent along with the key, since some controls react to the char
                 ' message rather than the key-down.
                 Tecla(Keys.Enter, ChrW(13))
                 Assert.False(dd.DroppedDown)
                 Tecla(Keys.A, "a"c)
                 Assert.True(dd.DroppedDown)
                 ' The key that opens the list is not left as text in the control.
                 Assert.Equal("", dd.Text)
                 ' Closing raises DropDownClosed; the cursor moves on only when asked.
                 f.lista.CloseDropDown()
                 Bombea()
                 ' bMueveCursorDD is still False here, so the focus stays on the dropdown.
                 Assert.Same(dd, f.ActiveControl)
                 ' Down opens it.
                 Tecla(Keys.Down)
                 Assert.True(dd.DroppedDown)
                 f.Cab.bMueveCursorDD = True
                 f.lista.CloseDropDown()
                 Bombea()
                 ' With bMueveCursorDD set, closing moves on to txt, which comes after the
                 ' dropdown in IND order (3, then 4).
                 Assert.Same(f.txt, f.ActiveControl)
                 ' Delete clears its value and hidden value.
                 dd.Focus()
                 dd.Value = "C1"
                 dd.ValorRealOculto = "X1"
                 ' Delete clears both the visible value and the hidden one.
                 Tecla(Keys.Delete)
                 Assert.Equal("", dd.Value)
                 Assert.Equal("", dd.ValorRealOculto)
                 ' Its two events, raised from outside.
                 Dim cerrada As Object = Nothing, especial As Object = Nothing
                 AddHandler dd.VentanaCerrada, Sub(x) cerrada = x
                 AddHandler dd.FormatoEspecial, Sub(x) especial = x
                 ' These two public methods raise the events directly, passing their argument
                 ' through unchanged.
                 dd.LanzaVentanaCerrada(f)
                 dd.CorreEventoFormatoEspecial(7)
                 Assert.Same(f, cerrada)
                 Assert.Equal(7, especial)
             End Sub)
    End Sub

End Class
