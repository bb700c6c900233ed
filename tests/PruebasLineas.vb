Imports C1.Win.C1TrueDBGrid

''' <summary>
''' Drives the order form's line grid inside EnUi with clicks and keys, answers its message boxes
''' through Dialogos, and then checks the grid, the events it raises and the stored PedidoLineas
''' rows.
''' </summary>
Public Class PruebasLineas

    ''' <summary>P1 with lines A, B, C loaded into the order form.</summary>
    Private Function Abre() As FormularioPedido
        ' Resets the order and its three lines before the form opens, so each test sees A, B and C
        ' with Cantidad 1, 2 and 3.
        Sql("DELETE FROM Pedidos", "DELETE FROM PedidoLineas")
        Sql("INSERT INTO Pedidos (Numero, Cliente) VALUES ('P1','C1')",
            "INSERT INTO PedidoLineas (Numero, Orden, Articulo, Cantidad) VALUES ('P1',1,'A',1),('P1',2,'B',2),('P1',3,'C',3)")
        ' Dialogos is reset before the form can raise any message.
        Dialogos.Limpia()
        Dim f As New FormularioPedido
        f.Show()
        Bombea()
        ' Typing the number and moving focus to the customer box is what loads order P1 and its
        ' lines into the grid.
        f.Escribe(f.txtNumero, "P1")
        f.Enfoca(f.txtCliente)
        Return f
    End Function

    Private Function Lineas() As String
        ' Returns P1's articles in Orden, joined with no separator, for example "CDB".
        Return CStr(Valor("SELECT GROUP_CONCAT(Articulo ORDER BY Orden SEPARATOR '') FROM PedidoLineas WHERE Numero='P1'"))
    End Function

    <Fact>
    Public Sub ReglasDeLaRejilla()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 Dim g As TSRejilla = f.Rejilla
                 Dim sucesos As New List(Of String)
                 ' Each handler logs its event and column, so the order of events can be compared
                 ' as one array.
                 AddHandler g.AntesEditarColumna, Sub(s, c, ByRef cancelar) sucesos.Add("editar " & c.DataField)
                 AddHandler g.AntesActualizarColumna, Sub(s, c, ByRef anterior, ByRef cancelar) sucesos.Add("antes " & c.DataField & " " & anterior.ToString)
                 AddHandler g.DespuesActualizarColumna, Sub(s, c) sucesos.Add("despues " & c.DataField & " " & c.Text)
                 AddHandler g.AntesActualizarFila, Sub(s, ByRef cancelar) sucesos.Add("fila")
                 ' The numeric column got the numeric editor at EndInit.
                 Assert.IsType(Of C1.Win.C1Input.C1NumericEdit)(g.Columns("Cantidad").Editor)
                 ' A repeated value is refused and cleared.
                 Dialogos.Pulsa(DialogResult.OK)
                 ' In row 1 (B), a is upper-cased and so repeats A; leaving the column shows the
                 ' message and puts B back.
                 EscribeCelda(g, 1, 0, "a")
                 g.Col = 1
                 Assert.Equal("La columna Articulo debe ser única.", Dialogos.Mensajes.Last)
                 Assert.Equal("B", g.Rows(1).Cells(0).Value)
                 ' Upper-cased, then the host hears about it.
                 EscribeCelda(g, 1, 0, "d")
                 g.Col = 1
                 Assert.Equal("D", g.Rows(1).Cells(0).Value)
                 ' Two edits were started, one per typed value, but only the accepted D reached
                 ' the before-update and after-update events, with B as the old value.
                 Assert.Equal({"editar Articulo", "editar Articulo", "antes Articulo B", "despues Articulo D"}, sucesos.ToArray())
                 ' A unique numeric column cleared repeats nothing: the host hears about it (and cancels).
                 g.CamposUnicos = "Articulo|Cantidad"
                 Dim vetaCantidad As TSRejilla.AntesActualizarColumnaEventHandler = Sub(s, c, ByRef anterior, ByRef cancelar) cancelar = (c.DataField = "Cantidad")
                 AddHandler g.AntesActualizarColumna, vetaCantidad
                 ' Clearing row 1's Cantidad raises the before-update event with the old value 2,
                 ' and the veto keeps 2 in the cell.
                 EscribeCelda(g, 1, 1, "")
                 g.Col = 0
                 Assert.Equal("antes Cantidad 2", sucesos.Last)
                 Assert.Equal(2, g.Rows(1).Cells(1).Value)
                 ' No message box came up without an answer queued.
                 Assert.Empty(Dialogos.Inesperados)
                 RemoveHandler g.AntesActualizarColumna, vetaCantidad
                 g.CamposUnicos = "Articulo"
                 ' A new row with a zero required column is refused; Escape drops it.
                 EscribeCelda(g, 3, 0, "e")
                 ' Row 3 is the new-row line after A, B and C, and 0 fails Cantidad's required
                 ' check.
                 EscribeCelda(g, 3, 1, "0")
                 Dialogos.Pulsa(DialogResult.OK)
                 ' Moving to row 0 runs the row's checks, and the cursor stays on the pending new
                 ' row.
                 g.Row = 0
                 Assert.Equal("La columna Cantidad es obligatoria.", Dialogos.Mensajes.Last)
                 Assert.Equal(3, g.Row)
                 Assert.Equal(AddNewModeEnum.AddNewPending, g.AddNewMode)
                 ' Escape cancels the pending row, leaving three rows in both the grid and the
                 ' DataTable.
                 Tecla(Keys.Escape, ChrW(27))
                 Assert.Equal(3, g.Splits(0).Rows.Count)
                 Assert.Equal(3, f.Cabecera.dsDatos.Tables("PedidoLineas").Rows.Count)
                 ' A value put through the column that breaks the unique field names CamposUnicos
                 ' when the row is left, with an arrow key too.
                 g.Row = 2
                 g.Columns("Articulo").Value = "A"
                 Dialogos.Pulsa(DialogResult.OK)
                 Tecla(Keys.Up)
                 ' Row 2 is C's row; after Up it is still 2, because the row check refused to let
                 ' the row be left.
                 Assert.Equal(2, g.Row)
                 Assert.Equal("No se pueden repetir el (los) campo(s) Articulo", Dialogos.Mensajes.Last)
                 ' The host's row event fired as well.
                 Assert.Contains("fila", sucesos)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
    End Sub

    <Fact>
    Public Sub SalirDeUnaFilaConUnClicOUnaFlechaPasaPorSusReglas()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 Dim g As TSRejilla = f.Rejilla
                 f.Enfoca(g)
                 ' B's Cantidad typed as 0, then a click on A's row: the row's checks keep the user on B.
                 ClicCelda(g, 1, 1)
                 ' The click put the cursor on column 1 of row 1, which is B's Cantidad.
                 Tecla(Keys.D0, "0"c)
                 Dialogos.Pulsa(DialogResult.OK)
                 ClicCelda(g, 0, 0)
                 Assert.Equal("La columna Cantidad es obligatoria.", Dialogos.Mensajes.Last)
                 ' Row and column both stay at 1, on the zero Cantidad.
                 Assert.Equal({1, 1}, {g.Row, g.Col})
                 ' The same with an arrow key.
                 Dialogos.Pulsa(DialogResult.OK)
                 Tecla(Keys.Up)
                 ' The arrow raises the second message, and the row is still 1.
                 Assert.Equal(2, Dialogos.Mensajes.Count)
                 Assert.Equal(1, g.Row)
                 ' A column update the host cancels keeps the old value; the user can type again.
                 Dim vetar As Boolean = True, ediciones As Integer
                 AddHandler g.AntesActualizarColumna, Sub(s, c, ByRef anterior, ByRef cancelar) cancelar = vetar
                 AddHandler g.AntesEditarColumna, Sub(s, c, ByRef cancelar) ediciones += 1
                 ' With the veto on, the typed x goes to the host, which cancels it.
                 ClicCelda(g, 1, 0)
                 Tecla(Keys.X, "x"c)
                 Tecla(Keys.Enter, ChrW(13))
                 ' The indexer takes column then row, so g(0, 1) is B's Articulo, unchanged after
                 ' the vetoed x.
                 Assert.Equal("B", g(0, 1).Value)
                 vetar = False
                 ' With the veto lifted, the 7 starts a second edit and ends up as B's Cantidad in
                 ' place of the 0, as the final query shows.
                 Tecla(Keys.D7, "7"c)
                 Assert.True(g.EditActive)
                 Assert.Equal(2, ediciones)
                 ' Corrected, the click leaves the row.
                 ClicCelda(g, 0, 0)
                 Assert.Equal(0, g.Row)
                 f.Enfoca(f.txtCliente)
                 ' F1 from the customer box writes the lines back and adds no message, so the
                 ' corrected row passes.
                 Tecla(Keys.F1)
                 Assert.Equal(2, Dialogos.Mensajes.Count)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        Assert.Equal(7, CInt(Valor("SELECT Cantidad FROM PedidoLineas WHERE Articulo='B'")))
    End Sub

    <Fact>
    Public Sub RejillaBloqueadaFiltroYAspecto()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 Dim g As TSRejilla = f.Rejilla
                 ' A read-only grid swallows the keys.
                 g.SoloLectura = True
                 g.Focus()
                 g.Row = 0 : g.Col = 0
                 Tecla(Keys.X, "x"c)
                 ' Ending the edit would commit any typed text; A staying in the cell shows the
                 ' key never reached it.
                 g.EditActive = False
                 Assert.Equal("A", g.Rows(0).Cells(0).Value)
                 g.SoloLectura = False
                 ' OptimizarFiltro turns a "*" filter into like on key up.
                 g.OptimizarFiltro = True
                 g.Columns("Articulo").FilterText = "A*"
                 ' Any key-up runs the filter rewrite, so a bare Control key is enough.
                 Tecla(Keys.ControlKey)
                 Assert.Equal("like", g.Columns("Articulo").FilterOperator)
                 ' RejillaFija and ColoresPredeterminados apply at initialisation.
                 Dim r As New TSRejilla With {.RejillaFija = True, .ColoresPredeterminados = True}
                 r.Columns.Add(New C1DataColumn With {.DataField = "X"})
                 ' BeginInit followed by EndInit is where RejillaFija and ColoresPredeterminados
                 ' take effect: columns cannot be moved or resized and the highlighted row turns
                 ' SteelBlue.
                 CType(r, System.ComponentModel.ISupportInitialize).BeginInit()
                 CType(r, System.ComponentModel.ISupportInitialize).EndInit()
                 Assert.False(r.Splits(0).AllowColMove)
                 Assert.False(r.Splits(0).DisplayColumns(0).AllowSizing)
                 Assert.Equal(Color.SteelBlue, r.Splits(0).HighLightRowStyle.BackColor)
                 ' The editor the user types in takes the editor style's colours.
                 Dim ds As New DataSet
                 ds.Tables.Add("T").Columns.Add("X")
                 ds.Tables("T").Rows.Add("a")
                 Dim h As New Form
                 h.Controls.Add(r)
                 h.Show()
                 ' The grid sits on a shown form and is bound before a cell can be clicked and
                 ' edited.
                 r.SetDataBinding(ds, "T", True)
                 r.Focus()
                 ClicCelda(r, 0, 0)
                 Tecla(Keys.B, "b"c)
                 ' EditingControl is the control being typed into, so its BackColor shows that the
                 ' editor style reached it.
                 Assert.Equal(Color.FromKnownColor(KnownColor.Info), r.EditingControl.BackColor)
             End Sub)
    End Sub

    <Fact>
    Public Sub EliminaLineaConF3YConElMenu()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 Dim vetar As Boolean = True
                 Dim despues As Integer
                 ' While vetar is true the before-delete handler cancels, so the first F3 leaves
                 ' three rows.
                 AddHandler f.Rejilla.AntesEliminar, Sub(s, ByRef cancelar) cancelar = vetar
                 AddHandler f.Rejilla.DespuesEliminar, Sub(s) despues += 1
                 f.Enfoca(f.Rejilla)
                 f.Rejilla.Row = 1
                 Tecla(Keys.F3)
                 Assert.Equal(3, f.Rejilla.Splits(0).Rows.Count)
                 vetar = False
                 Tecla(Keys.F3)
                 ' With the veto lifted, row 1 (B) is removed.
                 Assert.Equal(2, f.Rejilla.Splits(0).Rows.Count)
                 ' A right click on the current cell, then the menu.
                 ClicCelda(f.Rejilla, 0, 0)
                 ' A right click on the cell that is already current ends any edit before the menu
                 ' is used.
                 ClicCelda(f.Rejilla, 0, 0, Derecho:=True)
                 Assert.False(f.Rejilla.EditActive)
                 ' Item 0 is Elimina Línea; it removes row 0 (A) and leaves C.
                 f.Rejilla.ContextMenu.MenuItems(0).PerformClick()
                 Assert.Equal(1, f.Rejilla.Splits(0).Rows.Count)
                 Assert.Equal(3, despues)
                 f.Enfoca(f.txtCliente)
                 Tecla(Keys.F1)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        ' Only C is stored after the form has saved.
        Assert.Equal("C", Lineas())
    End Sub

    <Fact>
    Public Sub MueveLineasYGuardaElOrden()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 Dim menu As Menu.MenuItemCollection = f.Rejilla.ContextMenu.MenuItems
                 ' The menu's order fixes the indexes used below: 1 Mover a, 2 Mover Arriba, 3
                 ' Mover Abajo.
                 Assert.Equal({"Elimina Línea", "Mover a ...", "Mover Arriba", "Mover Abajo"}, menu.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray())
                 f.Enfoca(f.Rejilla)
                 ' What was typed in the row moves with it.
                 ClicCelda(f.Rejilla, 0, 0)
                 ' D is typed over A's Articulo before the move, to show that the pending edit
                 ' travels with its row.
                 Tecla(Keys.D, "d"c)
                 ClicCelda(f.Rejilla, 0, 1, Derecho:=True)
                 ' Mover Abajo on row 0 swaps it with B, and the cursor follows to row 1.
                 menu(3).PerformClick()
                 Assert.Equal(1, f.Rejilla.Row)
                 Assert.Equal({"B", "D", "C"}, Enumerable.Range(0, 3).Select(Function(i) CStr(f.Rejilla(0, i).Value)).ToArray())
                 f.Rejilla.Row = 2
                 ' Mover Arriba on row 2 (C) gives B, C, D.
                 menu(2).PerformClick()
                 ' "Mover a ..." keeps the row number within 1..Maximo.
                 f.Rejilla.Row = 0
                 Dim ir As Form = Nothing
                 ' The dialog is answered from inside: 80 is typed into Fila and Aceptar is
                 ' pressed once focus has left Fila.
                 Dialogos.Responde(Sub(d)
                                       ir = d
                                       Dim fila As Control = d.Controls("Fila")
                                       fila.Focus()
                                       fila.Text = "80"
                                       d.Controls("Aceptar").Focus()
                                       Bombea()
                                       CType(d.Controls("Aceptar"), Button).PerformClick()
                                   End Sub)
                 menu(1).PerformClick()
                 ' 80 was brought down to 3, the number of lines, so B moves to the end.
                 Assert.Equal("3", ir.Controls("Fila").Text)
                 f.Enfoca(f.txtCliente)
                 Tecla(Keys.F1)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        ' A B C -> B D C -> B C D -> C D B
        Assert.Equal("CDB", Lineas())
        ' Loaded again, the lines come back in their order, whatever their ids.
        Sql("UPDATE PedidoLineas SET Id = Id + 100 * (4 - Orden)")
        ' The UPDATE above adds 300 to the first line's Id, 200 to the second's and 100 to the
        ' third's, so the Ids no longer follow Orden, and a fresh form must still list C, D, B.
        EnUi(Sub()
                 Dim f As New FormularioPedido
                 f.Show()
                 f.Escribe(f.txtNumero, "P1")
                 f.Enfoca(f.txtCliente)
                 Assert.Equal({"C", "D", "B"}, Enumerable.Range(0, 3).Select(Function(i) CStr(f.Rejilla(0, i).Value)).ToArray())
             End Sub)
    End Sub

    <Fact>
    Public Sub CalculaFilasEliminadas()
        Dim t As New DataTable
        t.Columns.Add("x")
        For i As Integer = 0 To 5
            t.Rows.Add(i.ToString)
        Next
        t.AcceptChanges()
        t.Rows(1).Delete()
        t.Rows(2).Delete()
        t.Rows(5).Delete()
        EnUi(Sub()
                 Dim c As clCyveZo = Abre().Cabecera
                 ' Before visible row 1 there are two deleted rows; from row 3 on, one.
                 Assert.Equal(2, c.CalculaFilasEliminadas(t, 1, True))
                 ' Of six rows, 1, 2 and 5 are deleted, leaving 0, 3 and 4 visible; before visible
                 ' row 0 nothing is deleted.
                 Assert.Equal(0, c.CalculaFilasEliminadas(t, 0, True))
                 Assert.Equal(1, c.CalculaFilasEliminadas(t, 3, False))
                 ' With False the count runs from the given position to the end, so from 0 it
                 ' takes in all three deleted rows.
                 Assert.Equal(3, c.CalculaFilasEliminadas(t, 0, False))
             End Sub)
    End Sub

End Class
