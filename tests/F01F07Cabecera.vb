Public Class F01F07Cabecera

    Private Sub Datos()
        Sql("DELETE FROM Pedidos", "DELETE FROM PedidoLineas", "DELETE FROM Constantesl")
        Sql("INSERT INTO Pedidos (Numero, Cliente, Urgente, Notas) VALUES ('P1','C1',1,'hola')",
            "INSERT INTO PedidoLineas (Numero, Orden, Articulo, Cantidad) VALUES ('P1',1,'A',2),('P1',2,'B',3),('P2',1,'X',9)")
    End Sub

    <Fact>
    Public Sub F1_F2_AdjuntaYCargaUnRegistro()
        Datos()
        EnUi(Sub()
                 Dialogos.Limpia()
                 Dim f As New FormularioPedido
                 f.Show()
                 Bombea()
                 Assert.Equal("Estado: Sin Información", f.Estado.Text)
                 Assert.False(f.txtNumero.ReadOnly)
                 Assert.True(f.txtCliente.ReadOnly)
                 Assert.Equal(20, f.txtCliente.MaxLength)
                 f.Escribe(f.txtNumero, "P1")
                 f.Enfoca(f.txtNotas)
                 Assert.Empty(Dialogos.Inesperados)
                 Assert.Equal("Estado: Existe", f.Estado.Text)
                 Assert.Equal("C1", f.txtCliente.Text)
                 Assert.True(f.chkUrgente.Checked)
                 Assert.Equal("hola", f.txtNotas.Text)
                 Assert.Equal(2, f.Rejilla.Splits(0).Rows.Count)
             End Sub)
    End Sub

End Class
