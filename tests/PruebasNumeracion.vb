''' <summary>The other ways of numbering and storing: series, special numbers and prefixes,
''' a simulated store, a store that keeps the record, and a special select.</summary>
Public Class PruebasNumeracion

    ''' <summary>
    ''' Clears the four tables these tests touch and seeds order P1 with one line for customer C1.
    ''' It then empties the recorded dialogs and builds the form from the tag string. Antes runs
    ''' between construction and Show, so any handlers or lookup windows it adds are in place before
    ''' the form is shown.
    ''' </summary>
    Private Function Abre(ByVal TagNumero As String, Optional ByVal Antes As Action(Of FormularioPedido) = Nothing) As FormularioPedido
        ' Clearing Constantesl and Series with the orders means a counter left by one test, such
        ' as SER.B or PED, cannot change the numbers another test expects.
        Sql("DELETE FROM Pedidos", "DELETE FROM PedidoLineas", "DELETE FROM Constantesl", "DELETE FROM Series")
        Sql("INSERT INTO Pedidos (Numero, Cliente) VALUES ('P1','C1')",
            "INSERT INTO PedidoLineas (Numero, Orden, Articulo, Cantidad) VALUES ('P1',1,'A',1)")
        Dialogos.Limpia()
        Dim f As New FormularioPedido(TagNumero)
        If Antes IsNot Nothing Then Antes(f)
        f.Show()
        Bombea()
        Return f
    End Function

    <Fact>
    Public Sub NumeroPorSerie()
        EnUi(Sub()
                 Dim v As New VentanaBusqueda
                 Dim serie As String = ""
                 ' The asserts below show how the number is built: series, a slash, then the
                 ' counter plus one padded to three digits. For example, SER.B at 20 gives B/021,
                 ' and SER.D'A at 0 gives D'A/001.
                 Dim f As FormularioPedido = Abre("NBD:Numero|IND:1|CIN:S|SIGS:SER|LSIG:3",
                                                  Sub(x)
                                                      ' Registers the lookup window over Series, so
                                                      ' numbering a new record first asks which series to
                                                      ' use. The NuevoSiguienteSerie handler records the
                                                      ' series that was chosen.
                                                      x.Cabecera.AnadeVentanas("VentanaSeries", v, x.Cabecera.bdConexion, "Serie, Descripcion", "Series", "Serie", "", "Serie")
                                                      AddHandler x.Cabecera.NuevoSiguienteSerie, Sub(s) serie = s
                                                  End Sub)
                 ' These rows are inserted after Abre because Abre empties both tables. With the
                 ' window listing by Serie, row 1 is B here, and row 2 is D'A once that series is
                 ' added below.
                 Sql("INSERT INTO Series VALUES ('A','Serie A'),('B','Serie B')", "INSERT INTO Constantesl VALUES ('SER.A',7,''),('SER.B',20,'')")
                 ' The series window is cancelled: nothing is numbered.
                 Dialogos.Responde(Sub(d) d.Close())
                 ' F1 on the empty form asks for a new number. Closing the series window without
                 ' choosing leaves the field empty.
                 Tecla(Keys.F1)
                 Assert.Equal("", f.txtNumero.Text)
                 Dialogos.Responde(Sub(d)
                                       v.tdRejilla.Row = 1
                                       v.Aceptar.PerformClick()
                                   End Sub)
                 ' Choosing row 1 picks series B: its counter of 20 plus one gives 21, padded to
                 ' 021.
                 Tecla(Keys.F1)
                 Assert.Equal("B", serie)
                 Assert.Equal("B/021", f.txtNumero.Text)
                 Assert.Equal("Estado: Nuevo", f.Estado.Text)
                 f.Escribe(f.txtCliente, "C5")
                 ' The second F1 stores the record, and the cleared form reports no information.
                 Tecla(Keys.F1)
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 ' A series with a quote in its name numbers and stores the same way.
                 Sql("INSERT INTO Series VALUES ('D''A','Serie D')", "INSERT INTO Constantesl VALUES ('SER.D''A',0,'')")
                 Dialogos.Responde(Sub(d)
                                       v.tdRejilla.Row = 2
                                       v.Aceptar.PerformClick()
                                   End Sub)
                 Tecla(Keys.F1)
                 Assert.Equal("D'A/001", f.txtNumero.Text)
                 f.Escribe(f.txtCliente, "C9")
                 Tecla(Keys.F1)
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        ' These reads run once EnUi has returned, so they see what the form's stores left in the
        ' database.
        Assert.Equal("C9", Valor("SELECT Cliente FROM Pedidos WHERE Numero='D''A/001'"))
        ' The number is taken from the counter when the record is stored.
        Assert.Equal("C5", Valor("SELECT Cliente FROM Pedidos WHERE Numero='B/021'"))
        ' The counter now holds 21, the value that was used, so the next B number would be 022.
        Assert.Equal(21, CInt(Valor("SELECT VAN FROM Constantesl WHERE COD='SER.B'")))
    End Sub

    <Fact>
    Public Sub NumeroEspecialYPrefijoEspecial()
        EnUi(Sub()
                 ' SIGE: the host gives the number.
                 Dim antes As Integer
                 ' With SIGE, the NuevoSiguienteEspecial handler writes E-9 straight into the
                 ' field. Counting AntesAlmacenarSiguienteEspecial shows it is raised exactly
                 ' once, by the store.
                 Dim f As FormularioPedido = Abre("NBD:Numero|IND:1|CIN:S|SIGE:ESP",
                                                  Sub(x)
                                                      AddHandler x.Cabecera.NuevoSiguienteEspecial, Sub() x.txtNumero.Text = "E-9"
                                                      AddHandler x.Cabecera.AntesAlmacenarSiguienteEspecial, Sub() antes += 1
                                                  End Sub)
                 Tecla(Keys.F1)
                 Assert.Equal("E-9", f.txtNumero.Text)
                 Assert.Equal("Estado: Nuevo", f.Estado.Text)
                 f.Escribe(f.txtCliente, "C6")
                 Tecla(Keys.F1)
                 Assert.Equal(1, antes)
                 Assert.Equal("C6", Valor("SELECT Cliente FROM Pedidos WHERE Numero='E-9'"))
                 ' PSIGE: the counter with a prefix the host gives.
                 f = Abre("NBD:Numero|IND:1|CIN:S|SIG:PED|PSIGE:S",
                          Sub(x) AddHandler x.Cabecera.PrefijoSiguienteEspecial, Sub(ByRef p As String) p = "Z")
                 ' With the PED counter at 4, the next value is 5, and the host's prefix Z makes
                 ' the number Z/5.
                 Sql("INSERT INTO Constantesl VALUES ('PED',4,'')")
                 Tecla(Keys.F1)
                 Assert.Equal("Z/5", f.txtNumero.Text)
                 ' Another program takes Z/5 meanwhile: the store checks again and keeps the next.
                 Sql("INSERT INTO Pedidos (Numero, Cliente) VALUES ('Z/5','OTRO')")
                 f.Escribe(f.txtCliente, "C7")
                 ' Queues the OK for the message that reports the value the record was actually
                 ' stored under.
                 Dialogos.Pulsa(DialogResult.OK)
                 Tecla(Keys.F1)
                 Assert.Equal("El registro ha sido guardado con el valor: Z/6", Dialogos.Mensajes.Last)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        Assert.Equal("C7", Valor("SELECT Cliente FROM Pedidos WHERE Numero='Z/6'"))
    End Sub

    <Fact>
    Public Sub SimulacionYAlmacenarSinLimpiar()
        EnUi(Sub()
                 ' P1 already exists, so typing it loads the record and shows it as existing.
                 Dim f As FormularioPedido = Abre("NBD:Numero|IND:1|CIN:S")
                 Dim simulaciones As New List(Of Boolean)
                 ' Both handlers append the simulation flag, so each Almacena call adds two
                 ' entries in event order.
                 AddHandler f.Cabecera.AntesDeAlmacenarCabecera, Sub(ByRef c As Boolean, s As Boolean) simulaciones.Add(s)
                 AddHandler f.Cabecera.DespuesDeAlmacenar, Sub(ByRef salir As Boolean, s As Boolean) simulaciones.Add(s)
                 f.Escribe(f.txtNumero, "P1")
                 f.Enfoca(f.txtCliente)
                 f.Escribe(f.txtCliente, "C8")
                 f.Enfoca(f.txtNumero)
                 ' A simulation raises the events and saves nothing.
                 Assert.True(f.Cabecera.Almacena(True, True))
                 Assert.Equal("C1", Valor("SELECT Cliente FROM Pedidos WHERE Numero='P1'"))
                 Assert.Equal("Estado: Existe", f.Estado.Text)
                 ' Without clearing, the record is read again and stays on screen.
                 Assert.True(f.Cabecera.Almacena(False))
                 Assert.Equal("C8", Valor("SELECT Cliente FROM Pedidos WHERE Numero='P1'"))
                 Assert.Equal("Estado: Existe", f.Estado.Text)
                 Assert.Equal("C8", f.txtCliente.Text)
                 ' One grid row means P1's single line was read back after the store, not added a
                 ' second time.
                 Assert.Equal(1, f.Rejilla.Splits(0).Rows.Count)
                 Assert.Equal({True, True, False, False}, simulaciones.ToArray())
                 ' A key with a quote is read again after the store the same way.
                 Sql("INSERT INTO Pedidos (Numero, Cliente) VALUES ('O''1','C1')", "INSERT INTO PedidoLineas (Numero, Orden, Articulo, Cantidad) VALUES ('O''1',1,'Q',1)")
                 ' F6 leaves P1 before the quoted key is typed.
                 Tecla(Keys.F6)
                 f.Escribe(f.txtNumero, "O'1")
                 f.Enfoca(f.txtCliente)
                 f.Escribe(f.txtCliente, "C2")
                 f.Enfoca(f.txtNumero)
                 Assert.True(f.Cabecera.Almacena(False))
                 Assert.Equal("C2", Valor("SELECT Cliente FROM Pedidos WHERE Numero='O''1'"))
                 Assert.Equal(1, f.Rejilla.Splits(0).Rows.Count)
                 ' A check the host cancels before the required fields is no store.
                 AddHandler f.Cabecera.AntesDeComprobarObligatorios, Sub(ByRef c As Boolean, s As Boolean) c = True
                 Assert.False(f.Cabecera.Almacena(False))
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
    End Sub

    <Fact>
    Public Sub SeleccionEspecial()
        EnUi(Sub()
                 ' With SES:S, the host's clause replaces the read, so whatever number is typed,
                 ' P1 is loaded.
                 Dim f As FormularioPedido = Abre("NBD:Numero|IND:1|CIN:S|SES:S",
                                                  Sub(x) AddHandler x.Cabecera.SeleccionEspecial,
                                                      Sub(s As Object, ByRef clausula As String) clausula = "SELECT * FROM Pedidos WHERE Numero='P1'")
                 f.Escribe(f.txtNumero, "cualquiera")
                 f.Enfoca(f.txtCliente)
                 Assert.Equal("Estado: Existe", f.Estado.Text)
                 Assert.Equal("C1", f.txtCliente.Text)
             End Sub)
    End Sub

End Class
