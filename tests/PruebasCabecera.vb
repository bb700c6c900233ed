''' <summary>
''' The tests drive a FormularioPedido through the keystrokes, focus changes and grid edits a user
''' would make, and check its attached clCyveZo against the Pedidos, PedidoLineas and Constantesl
''' tables. Each test first resets the tables with Datos and then runs its screen steps inside EnUi,
''' mostly on a form opened through Abre. Answers to the message boxes a step will raise are queued
''' with Dialogos.Pulsa before that step, and Dialogos.Inesperados is expected to stay empty.
''' Assertions placed after EnUi read back what the form stored once the screen steps ended.
''' </summary>
Public Class PruebasCabecera

    ''' <summary>
    ''' Order P1 gets two lines and P2 gets one line but no header, so the deletion test can show
    ''' that only P1's lines go. Constantesl is emptied so the counter test starts from its own
    ''' rows.
    ''' </summary>
    Private Sub Datos()
        Sql("DELETE FROM Pedidos", "DELETE FROM PedidoLineas", "DELETE FROM Constantesl")
        Sql("INSERT INTO Pedidos (Numero, Cliente, Urgente, Notas) VALUES ('P1','C1',1,'hola')",
            "INSERT INTO PedidoLineas (Numero, Orden, Articulo, Cantidad) VALUES ('P1',1,'A',2),('P1',2,'B',3),('P2',1,'X',9)")
    End Sub

    ''' <summary>
    ''' Recorded dialogs are cleared before construction, so messages raised while the form attaches
    ''' count for the calling test. Bombea after Show lets pending window messages run before the
    ''' test acts.
    ''' </summary>
    Private Function Abre(Optional ByVal TagNumero As String = "NBD:Numero|IND:1|CIN:S", Optional ByVal SinInicializar As String = "", Optional ByVal Extra As Control = Nothing) As FormularioPedido
        Dialogos.Limpia()
        Dim f As New FormularioPedido(TagNumero, SinInicializar:=SinInicializar, Extra:=Extra)
        f.Show()
        Bombea()
        Return f
    End Function

    <Fact>
    Public Sub AdjuntaYCargaUnRegistro()
        Datos()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 ' The base form knows its clCyveZo.
                 Assert.Same(f.Cabecera, f.clCabecera)
                 ' S/I clears and locks all but the key, TabIndex follows IND, MaxLength the schema.
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 ' Only the key field stays editable in S/I.
                 Assert.False(f.txtNumero.ReadOnly)
                 Assert.True(f.txtCliente.ReadOnly)
                 Assert.Equal(20, f.txtCliente.MaxLength)
                 ' The 10 matches MXL:10 in the txtNotas tag. Cliente's 20 has no such tag entry.
                 Assert.Equal(10, f.txtNotas.MaxLength)
                 Assert.True(f.txtNumero.TabIndex < f.txtCliente.TabIndex AndAlso f.txtCliente.TabIndex < f.chkUrgente.TabIndex)
                 Assert.True(f.Teclas(4).Enabled AndAlso f.Teclas(8).Enabled)
                 ' F1 is disabled here because this key tag carries no SIG. With SIG, F1 is
                 ' enabled; see NumeroAutomaticoYAlmacenaConLineas.
                 Assert.False(f.Teclas(1).Enabled)
                 ' F7 carries ACC:ELIMINA, and with no record loaded it is expected to be
                 ' disabled.
                 Assert.False(f.Teclas(7).Enabled)
                 ' The menu text is built from the grid's DescripcionLinea, "Línea".
                 Assert.Equal("Elimina Línea", f.Rejilla.ContextMenu.MenuItems(0).Text)
                 ' The key typed and left loads header and lines.
                 f.Escribe(f.txtNumero, "P1")
                 ' Moving the focus away runs the key field's Validating, and the loaded values
                 ' are checked only after that.
                 f.Enfoca(f.txtNotas)
                 Assert.Empty(Dialogos.Inesperados)
                 Assert.Equal("Estado: Existe", f.Estado.Text)
                 Assert.Equal("C1", f.txtCliente.Text)
                 ' Once the record exists the locks flip: Cliente (BCO:O in its tag) becomes
                 ' editable, and Notas (BCO:N) becomes read-only.
                 Assert.False(f.txtCliente.ReadOnly)
                 Assert.True(f.txtNotas.ReadOnly)
                 Assert.True(f.chkUrgente.Checked)
                 Assert.Equal("hola", f.txtNotas.Text)
                 ' Only P1's two lines load. The P2 line is excluded by the CREC/CREL link on
                 ' Numero.
                 Assert.Equal(2, f.Rejilla.Splits(0).Rows.Count)
                 ' Row 1 is B because the lines come in Orden order.
                 Assert.Equal("B", f.Rejilla.Rows(1).Cells(0).Value)
                 Assert.True(f.Teclas(7).Enabled)
             End Sub)
    End Sub

    <Fact>
    Public Sub PantallasSinBusquedaDeUsuarioYConUnaLimpiezaFallida()
        Datos()
        EnUi(Sub()
                 Dialogos.Limpia()
                 ' APSB: no search and no DataSet, and a line grid all the same.
                 Dim sinBusqueda As New Form With {.Tag = "APSB:S"}
                 Dim g As New TSRejilla With {.Name = "Rejilla", .Tag = "LIN:PedidoLineas|CREC:Numero|CREL:Numero|IND:2"}
                 sinBusqueda.Controls.AddRange(New Control() {New Label With {.Name = "Estado"}, New TextBox With {.Name = "txtNumero", .Tag = "NBD:Numero|IND:1|CIN:S"}, g})
                 Dim cab As New clCyveZo(sinBusqueda, "Pedidos", Conexion())
                 ' The grid is expected to receive the clCyveZo that attached it.
                 Assert.Same(cab, g.clCab)
                 ' A user control made from another user control of the host's.
                 Dim uc As New ControlDerivado
                 ' The host control here is a UserControl two derivations deep, and its Estado
                 ' label is still found by name.
                 Dim cabUc As New clCyveZo(uc, "Pedidos", Conexion())
                 cabUc.Estado = "S/I"
                 Assert.Equal("Estado: Sin Información", uc.Estado.Text)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        ' A plain C1DropDownControl is cleared like the other fields; a reset that fails (here on a
        ' tab control left with no pages) still lets the field events run.
        EnUi(Sub()
                 Dim dd As New C1.Win.C1Input.C1DropDownControl With {.Name = "ddRef", .Tag = "NBD:Referencia|IND:7"}
                 Dim f As FormularioPedido = Abre(Extra:=dd)
                 Assert.Empty(Dialogos.Inesperados)
                 ' An empty TabControl as cPestana makes the next reset fail.
                 f.Cabecera.cPestana = New TabControl
                 ' OK answers the single message the failed reset shows.
                 Dialogos.Pulsa(DialogResult.OK)
                 f.Cabecera.Estado = "S/I"
                 Assert.Equal(1, Dialogos.Mensajes.Count)
                 Dim asignados As New List(Of Object)
                 ' The handler is added after the failed reset, so it shows that field events
                 ' still run afterwards.
                 AddHandler f.Cabecera.DespuesAsignarValor, Sub(c) asignados.Add(c)
                 f.Escribe(f.txtNumero, "P1")
                 f.Enfoca(f.txtNotas)
                 Assert.Contains(f.txtNumero, asignados)
             End Sub)
    End Sub

    ''' <summary>A host's user control, and one made from it.</summary>
    Private Class ControlBase
        Inherits UserControl
    End Class

    Private Class ControlDerivado
        Inherits ControlBase
        Public Estado As New Label With {.Name = "Estado"}

        Public Sub New()
            Controls.AddRange(New Control() {Estado, New TextBox With {.Name = "txtNumero", .Tag = "NBD:Numero|IND:1|CIN:S"}})
        End Sub
    End Class

    <Fact>
    Public Sub ClaveDesconocidaEmpiezaUnRegistroNuevo()
        Datos()
        EnUi(Sub()
                 ' An N-E field (not in the row) takes its VIN default on the screen only.
                 Dim aviso As New TextBox With {.Name = "txtAviso", .Tag = "NBD:N-E:Aviso|IND:7|VIN:hola"}
                 ' Referencia is named in SinInicializar, so the new row leaves that column as
                 ' DBNull.
                 Dim f As FormularioPedido = Abre(SinInicializar:="Referencia", Extra:=aviso)
                 f.Escribe(f.txtNumero, "P9")
                 f.Enfoca(f.txtNotas)
                 Assert.Empty(Dialogos.Inesperados)
                 Assert.Equal("Estado: Nuevo", f.Estado.Text)
                 ' "nota" comes from VIN:nota in the txtNotas tag.
                 Assert.Equal("nota", f.txtNotas.Text)
                 Assert.Equal("hola", aviso.Text)
                 Dim fila As DataRow = f.Cabecera.drCabeceraActual
                 Assert.Equal("P9", fila("Numero"))
                 ' The other columns start from typed defaults: Urgente is False and Cliente is
                 ' "".
                 Assert.Equal(False, fila("Urgente"))
                 Assert.Equal("", fila("Cliente"))
                 Assert.True(IsDBNull(fila("Referencia")))
                 ' A record that is only new cannot be deleted, so F7 stays disabled.
                 Assert.False(f.Teclas(7).Enabled)
             End Sub)
    End Sub

    <Fact>
    Public Sub ConSIGLaClaveDesconocidaSeRechaza()
        Datos()
        EnUi(Sub()
                 ' With SIG in the key tag, an unknown key is refused instead of starting a new
                 ' record.
                 Dim f As FormularioPedido = Abre("NBD:Numero|IND:1|CIN:S|SIG:PED")
                 Dialogos.Pulsa(DialogResult.OK)
                 f.Escribe(f.txtNumero, "P9")
                 f.Enfoca(f.txtNotas)
                 Assert.Equal({"Para dar de alta registros nuevos pulse F1"}, Dialogos.Mensajes)
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 ' The rejected key is cleared from the field and the state returns to S/I.
                 Assert.Equal("", f.txtNumero.Text)
             End Sub)
    End Sub

    <Fact>
    Public Sub NumeroAutomaticoYAlmacenaConLineas()
        Datos()
        ' PED holds counter 41 and PREF holds text AB. AB-00042 already exists, so the first
        ' candidate number is taken.
        Sql("INSERT INTO Constantesl VALUES ('PED',41,''),('PREF',0,'AB')", "INSERT INTO Pedidos (Numero) VALUES ('AB-00042')")
        EnUi(Sub()
                 ' SIG names the counter row, PSIG the prefix row, LSIG the digit count and CSEP
                 ' the separator. Together they build AB + "-" + 43 padded to 5 digits.
                 Dim f As FormularioPedido = Abre("NBD:Numero|IND:1|CIN:S|SIG:PED|PSIG:PREF|LSIG:5|CSEP:-")
                 Assert.True(f.Teclas(1).Enabled)
                 Tecla(Keys.F1)
                 ' 42 is taken, so the next free number is used.
                 Assert.Equal("AB-00043", f.txtNumero.Text)
                 Assert.Equal("Estado: Nuevo", f.Estado.Text)
                 ' The counter row is advanced to the number handed out.
                 Assert.Equal(43, CInt(Valor("SELECT VAN FROM Constantesl WHERE COD='PED'")))
                 ' The required field first.
                 Dialogos.Pulsa(DialogResult.OK)
                 ' F1 on a new record stores it. Cliente (BCO:O) is empty, so storing stops at the
                 ' required-field message.
                 Tecla(Keys.F1)
                 Assert.Equal("El campo Cliente es obligatorio", Dialogos.Mensajes.Last)
                 f.Escribe(f.txtCliente, "C7")
                 ' txtClave carries GE:S; the stored value is checked as not equal to the typed
                 ' text.
                 f.Escribe(f.txtClave, "secreto")
                 ' The lines are typed in lower case. The stored A and B come from
                 ' CamposEnMayusculas, and Orden 1 and 2 from CampoOrden.
                 EscribeCelda(f.Rejilla, 0, 0, "a")
                 EscribeCelda(f.Rejilla, 0, 1, "4")
                 EscribeCelda(f.Rejilla, 1, 0, "b")
                 EscribeCelda(f.Rejilla, 1, 1, "5")
                 f.Enfoca(f.txtNotas)
                 ' The number is taken again at store time and the user is told.
                 Dialogos.Pulsa(DialogResult.OK)
                 Tecla(Keys.F1)
                 ' With the counter at 43, taking a number again at store time yields 44, and the
                 ' stored key differs from the one shown.
                 Assert.Equal("El registro ha sido guardado con el valor: AB-00044", Dialogos.Mensajes.Last)
                 ' After a successful store the form returns to S/I.
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
             End Sub)
        Assert.Equal("C7", Valor("SELECT Cliente FROM Pedidos WHERE Numero='AB-00044'"))
        Assert.NotEqual("secreto", Valor("SELECT Clave FROM Pedidos WHERE Numero='AB-00044'"))
        Assert.Equal("A:1:4|B:2:5", Valor("SELECT GROUP_CONCAT(Articulo, ':', Orden, ':', Cantidad ORDER BY Orden SEPARATOR '|') FROM PedidoLineas WHERE Numero='AB-00044'"))
        ' The encrypted field comes back decrypted.
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 f.Escribe(f.txtNumero, "AB-00044")
                 f.Enfoca(f.txtNotas)
                 Assert.Equal("secreto", f.txtClave.Text)
             End Sub)
    End Sub

    <Fact>
    Public Sub EliminaCabeceraYLineas()
        Datos()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 Dim vetar As Boolean = True
                 ' The handler sets the ByRef flag, so setting vetar later changes the answer
                 ' without re-adding the handler.
                 AddHandler f.Cabecera.AntesDeEliminar, Sub(ByRef cancelar As Boolean) cancelar = vetar
                 f.Escribe(f.txtNumero, "P1")
                 f.Enfoca(f.txtNotas)
                 ' The host's veto comes before the question.
                 Tecla(Keys.F7)
                 ' While vetoed, F7 shows no question at all.
                 Assert.Empty(Dialogos.Mensajes)
                 vetar = False
                 Dialogos.Pulsa(DialogResult.No)
                 Tecla(Keys.F7)
                 ' Answering No keeps the record and its state.
                 Assert.Equal("Estado: Existe", f.Estado.Text)
                 ' A line added and not yet stored goes too.
                 EscribeCelda(f.Rejilla, 2, 0, "c")
                 EscribeCelda(f.Rejilla, 2, 1, "1")
                 f.Enfoca(f.txtNotas)
                 Assert.Equal(3, f.Rejilla.Splits(0).Rows.Count)
                 Dialogos.Pulsa(DialogResult.Yes)
                 ' Yes deletes the header and every line on screen, including the unsaved one.
                 Tecla(Keys.F7)
                 Assert.Equal("¿Está seguro de querer eliminar el registro?", Dialogos.Mensajes.Last)
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM Pedidos WHERE Numero='P1'")))
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM PedidoLineas WHERE Numero='P1'")))
        ' The P2 line, which shares no key with P1, must survive the deletion.
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM PedidoLineas WHERE Numero='P2'")))
    End Sub

    <Fact>
    Public Sub LimpiaYSale()
        Datos()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 f.Escribe(f.txtNumero, "P1")
                 f.Enfoca(f.txtNotas)
                 ' F6 empties the fields and the grid, and returns to S/I.
                 Tecla(Keys.F6)
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 Assert.Equal("", f.txtCliente.Text)
                 Assert.Equal(0, f.Rejilla.Splits(0).Rows.Count)
                 ' F8 closes the form, seen as it no longer being visible.
                 Tecla(Keys.F8)
                 Assert.False(f.Visible)
             End Sub)
    End Sub

End Class
