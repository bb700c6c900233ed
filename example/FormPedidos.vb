Imports C1.Win.C1TrueDBGrid

''' <summary>
''' An order header with its lines. The Tag of each control tells clCyveZo what to do with it:
''' NBD field, IND order, CIN:S key, SIG counter in Constantesl, BCO:O required, LIN/CREC/CREL lines.
''' </summary>
Public Class FormPedidos
    Inherits tsFormulario

    ''' <summary>
    ''' Its Name, Estado, matches the property set at the end of the constructor, but this label is
    ''' never given any text in this form.
    ''' </summary>
    Private Estado As New Label With {.Name = "Estado", .Location = New Point(8, 8), .AutoSize = True}
    Private txtNumero As New TextBox With {.Name = "txtNumero", .Location = New Point(90, 30), .Tag = "NBD:Numero|IND:1|CIN:S|SIG:PEDIDOS"}
    ''' <summary>
    ''' BCO:O stops Almacena from saving while the text is empty. SOB supplies the name used in the
    ''' warning, so it reads "El campo Cliente es obligatorio".
    ''' </summary>
    Private txtCliente As New TextBox With {.Name = "txtCliente", .Location = New Point(90, 56), .Tag = "NBD:Cliente|IND:2|BCO:O|SOB:Cliente"}
    Private chkUrgente As New CheckBox With {.Name = "chkUrgente", .Text = "Urgente", .Location = New Point(90, 82), .Tag = "NBD:Urgente|IND:3"}
    Private txtNotas As New TextBox With {.Name = "txtNotas", .Location = New Point(90, 108), .Width = 300, .Tag = "NBD:Notas|IND:4"}
    ''' <summary>
    ''' CREC and CREL are both Numero. On a new order, Almacena copies the header's Numero into each
    ''' line's Numero, and the lines reload filters on that column.
    ''' </summary>
    Private Rejilla As New TSRejilla With {.Name = "Rejilla", .Location = New Point(8, 140), .Size = New Size(480, 180),
                                          .Tag = "LIN:Lineas|CREC:Numero|CREL:Numero|IND:5"}

    Public Sub New()
        Text = "Pedidos"
        KeyPreview = True
        ClientSize = New Size(500, 370)
        Controls.Add(New Label With {.Text = "Número", .Location = New Point(8, 30), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Cliente (F4)", .Location = New Point(8, 56), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Notas", .Location = New Point(8, 108), .AutoSize = True})
        CType(Rejilla, System.ComponentModel.ISupportInitialize).BeginInit()
        Rejilla.Columns.Add(New C1DataColumn With {.DataField = "Articulo", .Caption = "Artículo"})
        Rejilla.Columns.Add(New C1DataColumn With {.DataField = "Cantidad", .Caption = "Cantidad"})
        Rejilla.AllowAddNew = True
        Rejilla.AllowDelete = True
        Rejilla.DescripcionLinea = "Línea"
        ' With CampoOrden set, Almacena renumbers the Orden of the lines that are not deleted as
        ' 1, 2, 3 in table order before each save.
        Rejilla.CampoOrden = "Orden"
        Rejilla.CadenaOrder = "ORDER BY Orden"
        Rejilla.CamposUnicos = "Articulo"
        Rejilla.CamposObligatorios = "Articulo|Cantidad"
        Rejilla.CamposEnMayusculas = "Articulo"
        Rejilla.CamposNumericos = "Cantidad"
        CType(Rejilla, System.ComponentModel.ISupportInitialize).EndInit()
        Controls.AddRange(New Control() {Estado, txtNumero, txtCliente, chkUrgente, txtNotas, Rejilla})
        Tecla(1, "Almacenar (F1)")
        Tecla(3, "Borra línea (F3)")
        Tecla(4, "Buscar (F4)")
        Tecla(6, "Limpiar (F6)")
        ' MasTag starts with a pipe so the extra key follows the FUN key, making this Tag
        ' "FUN:7|ACC:ELIMINA".
        Tecla(7, "Eliminar (F7)", "|ACC:ELIMINA")
        Tecla(8, "Salir (F8)")

        Dim conexion As New MySql.Data.MySqlClient.MySqlConnection(Configuration.ConfigurationManager.AppSettings("Conexion"))
        Dim cabecera As New clCyveZo(Me, "Pedidos", conexion)
        cabecera.AnadeVentanas("Cliente", New VentanaClientes, conexion, "Codigo, Nombre", "Clientes", "Codigo", "", "Codigo")
        ' Almacena treats every state except NUEVO as an edit that needs the Modificar permission.
        cabecera.Estado = "S/I"
    End Sub

    ''' <summary>
    ''' Buttons run left to right at y 330, with x equal to 8 plus 80 times the TsBoton count so
    ''' far. F1 sits at 8, F3 at 88 and F8 at 408, each 78 wide.
    ''' </summary>
    Private Sub Tecla(ByVal Numero As Integer, ByVal Texto As String, Optional ByVal MasTag As String = "")
        Controls.Add(New TsBoton With {.Name = "F" & Numero, .Text = Texto, .Tag = "FUN:" & Numero & MasTag,
                                       .Location = New Point(8 + (Controls.OfType(Of TsBoton).Count * 80), 330), .Size = New Size(78, 28)})
    End Sub
End Class
