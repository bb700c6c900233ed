''' <summary>
''' Exercises the lookup windows that clVentana attaches to a form: opening them with F4 or
''' Abre_Ventana, the SQL they build, the value they return to a text box, a grid column or a
''' tsDropDown, and their text filters. Abre resets the four tables and the dialog log, registers
''' the window through the callback before the form is shown, then types order P1 and focuses the
''' client field. Each test runs inside EnUi and registers a Dialogos.Responde handler before the
''' key or call that opens the window; the handler then acts on the open window as d. Each test ends
''' by asserting Dialogos.Inesperados is empty, so any dialog no handler answered fails the test.
''' </summary>
Public Class PruebasVentanas

    ''' <summary>The order form with P1 loaded; the lookup window is registered before it is shown, as a host does.</summary>
    Private Function Abre(ByVal Registra As Func(Of FormularioPedido, clVentana), ByRef Ventana As clVentana) As FormularioPedido
        ' The deletes run before the inserts, so rows left over from an earlier test cannot change
        ' the row counts asserted later.
        Sql("DELETE FROM Pedidos", "DELETE FROM PedidoLineas", "DELETE FROM Clientes", "DELETE FROM Articulos")
        ' Three clients give the lookup three rows; in Codigo order C1, C2, C3 sit at rows 0, 1,
        ' 2, and two articles, A and Z, sit at rows 0 and 1.
        Sql("INSERT INTO Pedidos (Numero, Cliente) VALUES ('P1','C1')",
            "INSERT INTO PedidoLineas (Numero, Orden, Articulo, Cantidad) VALUES ('P1',1,'A',2)",
            "INSERT INTO Clientes VALUES ('C1','Ana Lopez'),('C2','Juan Perez'),('C3','Ana Perez')",
            "INSERT INTO Articulos (Codigo, Nombre) VALUES ('A','Uno'),('Z','Zeta')")
        Dialogos.Limpia()
        Dim f As New FormularioPedido
        ' The window is added before Show, so it is already registered when the form is shown and
        ' activated.
        Ventana = Registra(f)
        f.Show()
        f.Activa()
        ' Bombea runs between showing the form and typing, so the show and activation settle
        ' before the first keystroke.
        Bombea()
        f.Escribe(f.txtNumero, "P1")
        f.Enfoca(f.txtCliente)
        Return f
    End Function

    <Fact>
    Public Sub F4AbreLaVentanaYDevuelveElValor()
        EnUi(Sub()
                 Dim v As New VentanaBusqueda
                 Dim cv As clVentana = Nothing
                 ' The return field is Codigo, so the text box receives the code rather than the
                 ' name; no WHERE is given, so the SQL asserted below has only the ORDER BY.
                 Dim f As FormularioPedido = Abre(Function(x) x.Cabecera.AnadeVentanas("Cliente", v, x.Cabecera.bdConexion, "Codigo, Nombre", "Clientes", "Codigo", "", "Codigo"), cv)
                 ' SoloLectura is set before F4 because the Down and Enter steps below depend on
                 ' the grid being read-only.
                 v.tdRejilla.SoloLectura = True
                 Dim filas As Integer
                 ' A double click returns the row.
                 Dialogos.Responde(Sub(d)
                                       ' Counted while the window is open, before the double click
                                       ' closes it; all three clients are expected.
                                       filas = v.tdRejilla.Splits(0).Rows.Count
                                       ' Row 1 in Codigo order is C2, the value the field then
                                       ' holds.
                                       ClicCelda(v.tdRejilla, 1, 0, Doble:=True)
                                   End Sub)
                 Tecla(Keys.F4)
                 Assert.Equal(3, filas)
                 Assert.Equal("C2", f.txtCliente.Text)
                 ' The stored sSQL is the column list, table and order joined without any WHERE
                 ' clause.
                 Assert.Equal("SELECT Codigo, Nombre FROM Clientes ORDER BY Codigo", cv.sSQL)
                 ' The window opens again; in its read-only grid Down moves, and Enter returns the current row.
                 f.Enfoca(f.txtCliente)
                 Dialogos.Responde(Sub(d)
                                       ' The grid takes focus first so the keys reach it rather
                                       ' than the form.
                                       v.tdRejilla.Focus()
                                       Tecla(Keys.Down)
                                       Tecla(Keys.Down)
                                       ' From the top row, two Downs reach row 2, C3, and Enter
                                       ' returns it.
                                       Tecla(Keys.Enter, ChrW(13))
                                   End Sub)
                 Tecla(Keys.F4)
                 Assert.Equal("C3", f.txtCliente.Text)
                 ' Escape closes it with nothing returned, and the field keeps its value.
                 f.Enfoca(f.txtCliente)
                 Dialogos.Responde(Sub(d) Tecla(Keys.Escape, ChrW(27)))
                 Tecla(Keys.F4)
                 ' sValorRetorno is emptied on Escape, and the text box is left as it was.
                 Assert.Equal("", cv.sValorRetorno)
                 Assert.Equal("C3", f.txtCliente.Text)
                 ' The form answers again afterwards.
                 Assert.True(f.Teclas(4).Enabled)
                 ' No row is moved, so Aceptar returns the first row, C1.
                 Dialogos.Responde(Sub(d) v.Aceptar.PerformClick())
                 Tecla(Keys.F4)
                 Assert.Equal("C1", f.txtCliente.Text)
                 ' A plain window with no return field: the host gives the value, and the window closes.
                 Dim v2 As New VentanaBusqueda
                 ' An empty last argument leaves this window with no return field, so only the
                 ' RetornaValorManual handler below supplies the value.
                 Dim cv2 As clVentana = f.Cabecera.AnadeVentanas("Manual", v2, f.Cabecera.bdConexion, "Codigo, Nombre", "Clientes", "Codigo", "", "")
                 ' The handler builds the value from the Nombre cell of the chosen row, so row 1
                 ' gives "M-Juan Perez".
                 AddHandler v2.tdRejilla.RetornaValorManual, Sub(ByRef a, ByRef c, ByRef valor) valor = "M-" & c("Nombre").Text
                 Dim abierta As Boolean
                 Dialogos.Responde(Sub(d)
                                       v2.tdRejilla.Row = 1
                                       v2.Aceptar.PerformClick()
                                       ' abierta records whether Aceptar left the window open; the
                                       ' Close that follows only runs if it did, and the assert
                                       ' below expects it never to.
                                       abierta = d.Visible
                                       If abierta Then d.Close()
                                   End Sub)
                 cv2.Abre_Ventana("Codigo", "*")
                 Assert.False(abierta)
                 Assert.Equal("M-Juan Perez", cv2.sValorRetorno)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
    End Sub

    <Fact>
    Public Sub PatronesYFiltros()
        EnUi(Sub()
                 Dim v As New VentanaBusqueda
                 Dim cv As clVentana = Nothing
                 ' This window has a WHERE of its own, Codigo<>'C9', so the patterns below must
                 ' combine with it.
                 Dim f As FormularioPedido = Abre(Function(x) x.Cabecera.AnadeVentanas("Cliente", v, x.Cabecera.bdConexion, "Codigo, Nombre", "Clientes", "", "Codigo<>'C9'", "Codigo"), cv)
                 Dim cuentas As New List(Of Integer)
                 ' Each call appends the grid's current row count; the final assert checks the
                 ' whole sequence at once.
                 Dim cuenta = Sub() cuentas.Add(v.tdRejilla.Splits(0).Rows.Count)
                 ' "*" patterns become parameters: a prefix and a like.
                 Dialogos.Responde(Sub(d)
                                       cuenta()
                                       d.Close()
                                   End Sub)
                 cv.Abre_Ventana("Nombre", "Ana*")
                 ' The prefix "Ana" has three characters, so the condition compares Mid(Nombre,1,
                 ' 3) with a parameter instead of putting the text into the SQL.
                 Assert.Contains("Mid(Nombre,1, 3) = @pv0", cv.sSQL)
                 Dialogos.Responde(Sub(d) d.Close())
                 cv.Abre_Ventana("Nombre", "*Perez")
                 Assert.Contains("Nombre like @pv0", cv.sSQL)
                 ' The prefix is the same without a WHERE of the window's own.
                 cv.sSQLWhere = ""
                 Dialogos.Responde(Sub(d)
                                       cuenta()
                                       d.Close()
                                   End Sub)
                 cv.Abre_Ventana("Nombre", "Ana*")
                 cv.sSQLWhere = "Codigo<>'C9'"
                 ' Filtrar by text and by words over the loaded window.
                 cv.Filtrar({"Codigo", "Nombre"}, "Perez", False)
                 cuenta()
                 ' With the words flag set, both "perez" and "ana" must match, leaving only Ana
                 ' Perez; the expected count is 1.
                 cv.Filtrar({"Nombre"}, "perez ana", True)
                 cuenta()
                 ' A filter bar narrows the read-only grid as the user types.
                 v.tdRejilla.FilterBar = True
                 v.tdRejilla.SoloLectura = True
                 Dialogos.Responde(Sub(d)
                                       v.tdRejilla.Focus()
                                       v.tdRejilla.Col = 1
                                       ' The column stays the current one while the rows come and go.
                                       For Each ch As Char In "J*" & ChrW(8) & ChrW(8) & "A*"
                                           Tecla(If(ch = ChrW(8), Keys.Back, Keys.None), ch)
                                           cuenta()
                                       Next
                                       d.Close()
                                   End Sub)
                 cv.Abre_Ventana("Nombre", "*")
                 ' The first four counts come from the two "Ana*" openings and the two Filtrar
                 ' calls; the last six come from the filter bar.
                 Assert.Equal({2, 2, 2, 1, 0, 1, 0, 3, 0, 2}, cuentas.ToArray())
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
    End Sub

    <Fact>
    Public Sub F4EnUnaColumnaDeLaRejilla()
        EnUi(Sub()
                 Dim v As New VentanaBusqueda
                 Dim cv As clVentana = Nothing
                 Dim f As FormularioPedido = Abre(Function(x) x.Cabecera.AnadeVentanas("Articulo", v, x.Cabecera.bdConexion, "Codigo, Nombre", "Articulos", "Codigo", "", "Codigo"), cv)
                 Dim despues As String = ""
                 ' The event reports the column's DataField and its text after the value is
                 ' written.
                 AddHandler f.Rejilla.DespuesActualizarColumna, Sub(s, c) despues = c.DataField & "=" & c.Text
                 f.Enfoca(f.Rejilla)
                 ' Row 0, column 0 of the order grid is the one line, article A, so F4 opens the
                 ' Articulos window for that cell.
                 f.Rejilla.Row = 0
                 f.Rejilla.Col = 0
                 Dialogos.Responde(Sub(d)
                                       v.tdRejilla.Row = 1
                                       v.Aceptar.PerformClick()
                                   End Sub)
                 Tecla(Keys.F4)
                 ' Row 1 of the lookup in Codigo order is Z, and writing it raises
                 ' DespuesActualizarColumna for the Articulo column.
                 Assert.Equal("Articulo=Z", despues)
                 Assert.Equal("Z", f.Rejilla.Columns("Articulo").Text)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
    End Sub

    <Fact>
    Public Sub VentanaDesplegableDevuelveAlDropDown()
        EnUi(Sub()
                 Sql("DELETE FROM Clientes", "INSERT INTO Clientes VALUES ('C1','Ana'),('C2','Juan')")
                 Dialogos.Limpia()
                 ' KeyPreview is set so the form sees keys before its controls do.
                 Dim host As New Form With {.KeyPreview = True}
                 Dim dd As New tsDropDown With {.Name = "ddCliente", .Tag = "NBD:Cliente|IND:1"}
                 Dim otro As New TextBox With {.Name = "txtOtro", .Tag = "NBD:Notas|IND:2"}
                 host.Controls.AddRange(New Control() {New Label With {.Name = "Estado"}, dd, otro})
                 ' The host has a Label named Estado next to the two tagged controls before
                 ' clCyveZo is created over it.
                 Dim cab As New clCyveZo(host, "Pedidos", Conexion())
                 cab.Estado = "S/I"
                 host.Show()
                 Bombea()
                 Dim v As New VentanaDesplegable
                 ' The trailing True and dd attach this window to the drop-down instead of opening
                 ' it as a separate dialog.
                 cab.AnadeVentanas("Cliente", v, cab.bdConexion, "Codigo, Nombre", "Clientes", "Codigo", "", "Codigo", True, dd)
                 Dim cerrada As Boolean
                 AddHandler dd.VentanaCerrada, Sub(s) cerrada = True
                 dd.Focus()
                 Bombea()
                 ' Down on the focused drop-down opens the list and loads both clients.
                 Tecla(Keys.Down)
                 Assert.True(dd.DroppedDown)
                 Assert.Equal(2, v.tdRejilla.Splits(0).Rows.Count)
                 ' A double-click on the row that is current when the list opens chooses it too.
                 Dim actual As Integer = v.tdRejilla.Row
                 ClicCelda(v.tdRejilla, actual, 0, Doble:=True)
                 Assert.False(dd.DroppedDown)
                 Assert.Equal({"C1", "C2"}(actual), dd.Value)
                 dd.Focus()
                 dd.OpenDropDown()
                 Bombea()
                 ClicCelda(v.tdRejilla, 1, 0, Doble:=True)
                 Assert.False(dd.DroppedDown)
                 Assert.Equal("C2", dd.Value)
                 ' VentanaCerrada was raised when the list closed.
                 Assert.True(cerrada)
                 ' Closing moved the cursor on.
                 Assert.True(otro.Focused)
                 ' With MostrarValorEspecial the value goes hidden and to FormatoEspecial.
                 dd.MostrarValorEspecial = True
                 Dim especial As Object = Nothing
                 AddHandler dd.FormatoEspecial, Sub(x) especial = x
                 dd.Focus()
                 dd.OpenDropDown()
                 Bombea()
                 ' The list still shows both columns with this setting.
                 Assert.Equal(2, v.tdRejilla.Columns.Count)
                 ClicCelda(v.tdRejilla, 0, 0, Doble:=True)
                 Assert.Equal("C1", dd.ValorRealOculto)
                 ' FormatoEspecial receives the code of row 0, C1.
                 Assert.Equal("C1", especial)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
    End Sub

End Class
