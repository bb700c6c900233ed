Public Class PruebasTeclado

    Private Function Abre(Optional ByVal Permiso As String = "", Optional ByVal Usuario As Long = 0, Optional ByVal Extra As Control = Nothing) As FormularioPedido
        Sql("DELETE FROM Pedidos", "DELETE FROM PedidoLineas")
        Sql("INSERT INTO Pedidos (Numero, Cliente) VALUES ('P1','C1')",
            "INSERT INTO PedidoLineas (Numero, Orden, Articulo, Cantidad) VALUES ('P1',1,'A',1),('P1',2,'B',2)")
        Dialogos.Limpia()
        Dim f As New FormularioPedido("NBD:Numero|IND:1|CIN:S", Permiso, Usuario, Extra:=Extra)
        f.Show()
        Bombea()
        Return f
    End Function

    Private Sub Carga(ByVal f As FormularioPedido)
        f.Escribe(f.txtNumero, "P1")
        f.Enfoca(f.txtCliente)
    End Sub

    <Fact>
    Public Sub EnterRecorreLosCamposPorIND()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 Carga(f)
                 ' USC:0 is skipped: Cliente (2) goes to Notas (4).
                 Tecla(Keys.Enter, ChrW(13))
                 Assert.Same(f.txtNotas, f.ActiveControl)
                 ' Shift goes back.
                 Tecla(Keys.Enter, ChrW(13), ConMayusculas:=True)
                 Assert.Same(f.txtCliente, f.ActiveControl)
                 ' Outside S/I disabled controls are skipped, and after the last comes the first.
                 f.txtClave.Enabled = False
                 f.Rejilla.Enabled = False
                 f.Enfoca(f.txtNotas)
                 Tecla(Keys.Enter, ChrW(13))
                 Assert.Same(f.txtNumero, f.ActiveControl)
                 ' And Shift on the first goes back to the last.
                 f.Rejilla.Enabled = True
                 Tecla(Keys.Enter, ChrW(13), ConMayusculas:=True)
                 Assert.Same(f.Rejilla, f.ActiveControl)
                 ' Also when the first is skipped on the way back.
                 f.txtNumero.Enabled = False
                 f.Enfoca(f.txtCliente)
                 Tecla(Keys.Enter, ChrW(13), ConMayusculas:=True)
                 Assert.Same(f.Rejilla, f.ActiveControl)
             End Sub)
    End Sub

    <Fact>
    Public Sub EnterEnLaRejillaYBotones()
        EnUi(Sub()
                 Dim barra As New ToolBar With {.Tag = "FUN:BARRA"}
                 Dim borra As New ToolBarButton With {.Tag = "FUN:9|ACC:BORRA"}
                 Dim valida As New ToolBarButton With {.Tag = "FUN:10|VCO:S"}
                 barra.Buttons.AddRange({borra, valida})
                 Dim f As FormularioPedido = Abre(Extra:=barra)
                 Carga(f)
                 ' In the grid Enter walks the columns, then the next row, then a new row.
                 f.Enfoca(f.Rejilla)
                 f.Rejilla.Row = 0 : f.Rejilla.Col = 0
                 Tecla(Keys.Enter, ChrW(13))
                 Assert.Equal({0, 1}, {f.Rejilla.Row, f.Rejilla.Col})
                 Tecla(Keys.Enter, ChrW(13))
                 Assert.Equal({1, 0}, {f.Rejilla.Row, f.Rejilla.Col})
                 Tecla(Keys.Enter, ChrW(13))
                 Tecla(Keys.Enter, ChrW(13))
                 Assert.Equal({2, 0}, {f.Rejilla.Row, f.Rejilla.Col})
                 Assert.Equal(C1.Win.C1TrueDBGrid.AddNewModeEnum.AddNewCurrent, f.Rejilla.AddNewMode)
                 ' A toolbar button with VCO writes the active field to the row before its action.
                 Dim pulsadas As New List(Of String)
                 AddHandler f.Cabecera.DespuesFPulsado, Sub(t) pulsadas.Add(t)
                 f.Enfoca(f.txtCliente)
                 f.txtCliente.Text = "CX"
                 Dim boton = Sub(b As ToolBarButton) GetType(ToolBar).GetMethod("OnButtonClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(barra, {New ToolBarButtonClickEventArgs(b)})
                 boton(valida)
                 Assert.Equal("CX", f.Cabecera.drCabeceraActual("Cliente"))
                 Assert.Equal({"10"}, pulsadas.ToArray())
                 ' A disabled key does nothing unless forced; its ACC names the action.
                 borra.Enabled = False
                 boton(borra)
                 Assert.Equal("Estado: Existe", f.Estado.Text)
                 f.Cabecera.Formulario_FPulsado("9", borra, True)
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 ' A TsBoton acts on press and release over it, not when the pointer left it.
                 Carga(f)
                 Clic(f.Teclas(6), SaleAntesDeSoltar:=True)
                 Assert.Equal("Estado: Existe", f.Estado.Text)
                 Clic(f.Teclas(6))
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
    End Sub

    <Fact>
    Public Sub LineasTecleadasConEnter()
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre()
                 f.Escribe(f.txtNumero, "P5")
                 f.Enfoca(f.txtCliente)
                 f.Escribe(f.txtCliente, "C1")
                 ' Typed into the new row of the grid, Enter goes to the next column and then to a new row.
                 f.Enfoca(f.Rejilla)
                 For Each ch As Char In "perno"
                     Tecla(Keys.A, ch)
                 Next
                 Tecla(Keys.Enter, ChrW(13))
                 Assert.Equal(1, f.Rejilla.Col)
                 Tecla(Keys.D5, "5"c)
                 Tecla(Keys.Enter, ChrW(13))
                 Assert.Equal({1, 0}, {f.Rejilla.Row, f.Rejilla.Col})
                 Assert.Equal(C1.Win.C1TrueDBGrid.AddNewModeEnum.AddNewCurrent, f.Rejilla.AddNewMode)
                 Dim lineas As DataTable = f.Cabecera.dsDatos.Tables("PedidoLineas")
                 Assert.Equal(1, lineas.Rows.Count)
                 Assert.Equal({"PERNO", "5"}, {CStr(lineas.Rows(0)("Articulo")), CStr(lineas.Rows(0)("Cantidad"))})
                 Assert.Equal(2, f.Rejilla.Splits(0).Rows.Count)
                 Assert.Empty(Dialogos.Mensajes)
             End Sub)
    End Sub

    Private Sub Permisos(ByVal ParamArray Filas() As String)
        Sql("DELETE FROM Autorizaciones", "DELETE FROM Usuarios", "INSERT INTO Usuarios VALUES (5, 2)")
        For Each fila As String In Filas
            Sql("INSERT INTO Autorizaciones VALUES (" & fila & ")")
        Next
    End Sub

    <Fact>
    Public Sub PermisosDelGrupoYDelUsuario()
        ' The group may consult and modify, not add nor delete.
        Permisos("'PED','GRUPO',2,1,0,1,0,0")
        EnUi(Sub()
                 Dim f As FormularioPedido = Abre("PED", 5)
                 Assert.True(f.Visible)
                 Dim c As clCyveZo = f.Cabecera
                 Assert.True(c.CompruebaPermisos("PED", 5, clCyveZo.TiposPermisosEnum.Consultar))
                 Assert.False(c.CompruebaPermisos("PED", 5, clCyveZo.TiposPermisosEnum.Nuevos))
                 Assert.True(c.CompruebaPermisos("", 5, clCyveZo.TiposPermisosEnum.Eliminar))
                 Carga(f)
                 Dialogos.Pulsa(DialogResult.OK)
                 Tecla(Keys.F7)
                 Assert.Equal("No tiene permisos para eliminar registros de esta aplicación", Dialogos.Mensajes.Last)
                 Tecla(Keys.F6)
                 f.Escribe(f.txtNumero, "P7")
                 f.Enfoca(f.txtCliente)
                 f.Escribe(f.txtCliente, "C9")
                 Dialogos.Pulsa(DialogResult.OK)
                 Tecla(Keys.F1)
                 Assert.Equal("No tiene permisos para almacenar nuevos registros de esta aplicación", Dialogos.Mensajes.Last)
                 Assert.Empty(Dialogos.Inesperados)
             End Sub)
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM Pedidos")))
        ' A row for the user wins over the group: no consult closes the form when shown.
        Permisos("'PED','GRUPO',2,1,1,1,1,0", "'PED','USUARIO',5,0,1,1,1,0")
        EnUi(Sub()
                 Dialogos.Limpia()
                 Dialogos.Pulsa(DialogResult.OK)
                 Dim f As FormularioPedido = Abre("PED", 5)
                 Assert.False(f.Visible)
                 ' The one message, and no box from the fields as the form goes.
                 Assert.Equal({"No tiene permisos para utilizar esta aplicación"}, Dialogos.Mensajes.ToArray())
             End Sub)
    End Sub

End Class
