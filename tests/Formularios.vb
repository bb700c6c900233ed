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
                   Optional ByVal Permiso As String = "", Optional ByVal Usuario As Long = 0,
                   Optional ByVal SinInicializar As String = "", Optional ByVal Extra As Control = Nothing)
        KeyPreview = True
        ClientSize = New Size(640, 400)
        txtNumero.Tag = TagNumero
        txtCliente.Tag = "NBD:Cliente|IND:2|BCO:O|SOB:Cliente"
        chkUrgente.Tag = "NBD:Urgente|IND:3|USC:0"
        txtNotas.Tag = "NBD:Notas|IND:4|VIN:nota|BCO:N|MXL:10"
        txtClave.Tag = "NBD:Clave|IND:5|GE:S"
        Rejilla.Tag = "LIN:PedidoLineas|CREC:Numero|CREL:Numero|IND:6"
        CType(Rejilla, System.ComponentModel.ISupportInitialize).BeginInit()
        For Each campo As String In {"Articulo", "Cantidad"}
            Rejilla.Columns.Add(New C1DataColumn With {.DataField = campo, .Caption = campo})
        Next
        Rejilla.AllowAddNew = True
        Rejilla.AllowDelete = True
        Rejilla.CampoOrden = "Orden"
        Rejilla.CadenaOrder = "ORDER BY Orden"
        Rejilla.DescripcionLinea = "Línea"
        Rejilla.CamposEnMayusculas = "Articulo"
        Rejilla.CamposUnicos = "Articulo"
        Rejilla.CamposObligatorios = "Articulo|Cantidad"
        Rejilla.CamposNumericos = "Cantidad"
        CType(Rejilla, System.ComponentModel.ISupportInitialize).EndInit()
        Controls.AddRange(New Control() {Estado, txtNumero, txtCliente, chkUrgente, txtNotas, txtClave, Rejilla})
        For Each f As Integer In {1, 3, 4, 6, 7, 8}
            Dim b As New TsBoton With {.Name = "F" & f, .Text = "F" & f, .Tag = "FUN:" & f & If(f = 7, "|ACC:ELIMINA", ""), .Location = New Point(10 + (f - 1) * 70, 360), .Width = 65}
            Teclas(f) = b
            Controls.Add(b)
        Next
        If Extra IsNot Nothing Then Controls.Add(Extra)
        Cabecera = New clCyveZo(Me, "Pedidos", Conexion(), False, "", "", SinInicializar, Permiso, Usuario)
        Cabecera.Estado = "S/I"
    End Sub

    ''' <summary>The activation a window manager sends when the form comes to the front (Xvfb runs none).</summary>
    Public Sub Activa()
        OnActivated(EventArgs.Empty)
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

End Class

''' <summary>Keyboard and mouse as a user gives them to a shown form.</summary>
Public Module Usuario

    ''' <summary>
    ''' A key pressed and released on the focused control, delivered as the message loop delivers
    ''' it: PreProcessMessage first (the form sees it with KeyPreview), then the control itself.
    ''' </summary>
    Public Sub Tecla(ByVal Codigo As Keys, Optional ByVal Caracter As Char = Nothing, Optional ByVal ConMayusculas As Boolean = False)
        If ConMayusculas Then Entrega(Enfocado(), &H100, CInt(Keys.ShiftKey))
        Dim c As Control = Enfocado()
        Entrega(c, &H100, CInt(Codigo))
        If Caracter <> Nothing Then Entrega(Enfocado(), &H102, AscW(Caracter))
        Entrega(Enfocado(), &H101, CInt(Codigo))
        If ConMayusculas Then Entrega(Enfocado(), &H101, CInt(Keys.ShiftKey))
        Bombea()
    End Sub

    ''' <summary>The control that has the focus in the active form.</summary>
    Public Function Enfocado() As Control
        Dim c As Control = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible AndAlso x.Modal)
        If c Is Nothing Then c = Form.ActiveForm
        If c Is Nothing Then c = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible)
        ' Down to the control that has the focus (a grid's editing box included).
        Do While c IsNot Nothing
            Dim hijo As Control = Nothing
            If TypeOf c Is ContainerControl Then hijo = CType(c, ContainerControl).ActiveControl
            If hijo Is Nothing Then hijo = c.Controls.Cast(Of Control).FirstOrDefault(Function(x) x.ContainsFocus)
            If hijo Is Nothing Then Exit Do
            c = hijo
        Loop
        Return c
    End Function

    Private Sub Entrega(ByVal c As Control, ByVal Msg As Integer, ByVal Parametro As Integer)
        If c Is Nothing Then Exit Sub
        Dim m As Message = Message.Create(c.Handle, Msg, New IntPtr(Parametro), IntPtr.Zero)
        If Not c.PreProcessMessage(m) Then Mensaje(c, m)
    End Sub

    ''' <summary>A press and release of the left button over a control, as the window system sends them.</summary>
    Public Sub Clic(ByVal c As Control, Optional ByVal SaleAntesDeSoltar As Boolean = False)
        Mensaje(c, &H201)
        If SaleAntesDeSoltar Then Mensaje(c, &H2A3)
        Mensaje(c, &H202)
        Bombea()
    End Sub

    ''' <summary>
    ''' A click on a grid's cell, or a double click, as the window system sends it. With the right
    ''' button only the press is sent: the test then chooses from the context menu. A press goes to
    ''' the window under the pointer (the editor a first click opened), its release to the same one,
    ''' and a second press is a double click only in the window that had the first.
    ''' </summary>
    Public Sub ClicCelda(ByVal g As DataGridView, ByVal Fila As Integer, ByVal Columna As Integer, Optional ByVal Derecho As Boolean = False, Optional ByVal Doble As Boolean = False)
        Dim r As Rectangle = g.GetCellDisplayRectangle(Columna, Fila, False)
        Dim centro As New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
        Dim anterior As Control = Nothing
        For Each m As Integer In If(Derecho, {&H204}, If(Doble, {&H201, &H202, &H203, &H202}, {&H201, &H202}))
            Dim destino As Control = If(m = &H202, anterior, If(g.GetChildAtPoint(centro, GetChildAtPointSkip.Invisible), g))
            Dim p As Point = destino.PointToClient(g.PointToScreen(centro))
            Dim tipo As Integer = If(m = &H203 AndAlso destino IsNot anterior, &H201, m)
            Mensaje(destino, Message.Create(destino.Handle, tipo, New IntPtr(If(m = &H202, 0, If(Derecho, 2, 1))), New IntPtr(p.Y << 16 Or p.X)))
            anterior = destino
            Bombea(2)
        Next
        Bombea()
    End Sub

    Private Sub Mensaje(ByVal c As Control, ByVal Msg As Integer)
        Mensaje(c, Message.Create(c.Handle, Msg, IntPtr.Zero, IntPtr.Zero))
    End Sub

    Private Sub Mensaje(ByVal c As Control, ByVal m As Message)
        Dim wp = GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim args() As Object = {m}
        wp.Invoke(c, args)
    End Sub

    ''' <summary>Types a text into a grid cell: the cell becomes current, is edited and left dirty.</summary>
    Public Sub EscribeCelda(ByVal g As TSRejilla, ByVal Fila As Integer, ByVal Columna As Integer, ByVal Texto As String)
        If Not g.Focused Then g.Focus()
        Bombea()
        g.Row = Fila
        g.Col = Columna
        g.EditActive = True
        g.EditingControl.Text = Texto
        g.NotifyCurrentCellDirty(True)
        Bombea()
    End Sub
End Module

''' <summary>A lookup window as a host writes one: a TSRejilla named tdRejilla, a search box and Aceptar.</summary>
Public Class VentanaBusqueda
    Inherits Form

    Public tdRejilla As New TSRejilla With {.Name = "tdRejilla", .Location = New Point(5, 30), .Size = New Size(300, 150)}
    Public tbBusqueda As New TextBox With {.Name = "tbBusqueda", .Location = New Point(5, 5)}
    Public Aceptar As New Button With {.Name = "Aceptar", .Text = "Aceptar", .Location = New Point(5, 185)}

    Public Sub New()
        KeyPreview = True
        Controls.AddRange(New Control() {tbBusqueda, tdRejilla, Aceptar})
    End Sub
End Class

''' <summary>The same window shown as the list of a dropdown.</summary>
Public Class VentanaDesplegable
    Inherits C1.Win.C1Input.DropDownForm

    Public tdRejilla As New TSRejilla With {.Name = "tdRejilla", .Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(tdRejilla)
    End Sub
End Class
