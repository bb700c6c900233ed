Imports C1.Win.C1TrueDBGrid

''' <summary>
''' A host form as a user of the library writes one: an order header with its lines, keys F1..F8
''' as TsBoton, attached with New clCyveZo and Estado "S/I".
''' </summary>
Public Class FormularioPedido
    Inherits tsFormulario

    Public Estado As New Label With {.Name = "Estado", .Location = New Point(10, 5), .Width = 300}
    Public txtNumero As New TextBox With {.Name = "txtNumero", .Location = New Point(10, 30)}
    Public txtCliente As New TextBox With {.Name = "txtCliente", .Location = New Point(10, 55)}
    Public chkUrgente As New CheckBox With {.Name = "chkUrgente", .Location = New Point(10, 80)}
    Public txtNotas As New TextBox With {.Name = "txtNotas", .Location = New Point(10, 105)}
    Public txtClave As New TextBox With {.Name = "txtClave", .Location = New Point(10, 130)}
    Public Rejilla As New TSRejilla With {.Name = "Rejilla", .Location = New Point(10, 160), .Size = New Size(400, 150)}
    Public Teclas As New Dictionary(Of Integer, TsBoton)
    Public Cabecera As clCyveZo

    ''' <summary>TagNumero replaces the key field's tag (for SIG and the like); Permiso and Usuario go to clCyveZo.</summary>
    Public Sub New(Optional ByVal TagNumero As String = "NBD:Numero|IND:1|CIN:S",
                   Optional ByVal Permiso As String = "", Optional ByVal Usuario As Long = 0)
        KeyPreview = True
        ClientSize = New Size(640, 400)
        txtNumero.Tag = TagNumero
        txtCliente.Tag = "NBD:Cliente|IND:2|BCO:SNO|SOB:Cliente"
        chkUrgente.Tag = "NBD:Urgente|IND:3"
        txtNotas.Tag = "NBD:Notas|IND:4"
        txtClave.Tag = "NBD:Clave|IND:5|GE:S"
        Rejilla.Tag = "LIN:PedidoLineas|CREC:Numero|CREL:Numero|IND:6"
        CType(Rejilla, System.ComponentModel.ISupportInitialize).BeginInit()
        For Each campo As String In {"Articulo", "Cantidad"}
            Rejilla.Columns.Add(New C1DataColumn With {.DataField = campo, .Caption = campo})
        Next
        Rejilla.AllowAddNew = True
        Rejilla.AllowDelete = True
        Rejilla.CampoOrden = "Orden"
        Rejilla.DescripcionLinea = "Línea"
        Rejilla.CamposEnMayusculas = "Articulo"
        Rejilla.CamposUnicos = "Articulo"
        Rejilla.CamposObligatorios = "Articulo|Cantidad"
        Rejilla.CamposNumericos = "Cantidad"
        CType(Rejilla, System.ComponentModel.ISupportInitialize).EndInit()
        Controls.AddRange(New Control() {Estado, txtNumero, txtCliente, chkUrgente, txtNotas, txtClave, Rejilla})
        For Each f As Integer In {1, 3, 4, 6, 7, 8}
            Dim b As New TsBoton With {.Name = "F" & f, .Text = "F" & f, .Tag = "FUN:" & f, .Location = New Point(10 + (f - 1) * 70, 360), .Width = 65}
            Teclas(f) = b
            Controls.Add(b)
        Next
        Cabecera = New clCyveZo(Me, "Pedidos", Conexion(), False, "", "", "", Permiso, Usuario)
        Cabecera.Estado = "S/I"
    End Sub

    ''' <summary>Focus to a control as a click or Tab would, running the Validating of the one that leaves.</summary>
    Public Sub Enfoca(ByVal c As Control)
        c.Focus()
        Bombea()
    End Sub

    ''' <summary>Types the text into the focused text box.</summary>
    Public Sub Escribe(ByVal c As Control, ByVal Texto As String)
        Enfoca(c)
        c.Text = Texto
        Bombea()
    End Sub

    ''' <summary>A function key pressed and released on the form.</summary>
    Public Sub Pulsa(ByVal Tecla As Keys)
        SendKeys.SendWait("{" & Tecla.ToString().ToUpper() & "}")
        Bombea()
    End Sub
End Class
