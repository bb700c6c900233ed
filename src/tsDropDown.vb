Imports System.Windows.Forms

''' <summary>
''' Dropdown that can open from the keyboard and clear its value with Delete. It also exposes
''' FormatoEspecial and VentanaCerrada for other code to raise.
''' </summary>
Public Class tsDropDown
    Inherits C1.Win.C1Input.C1DropDownControl

    Private bAbrirAlPresionarTecla As Boolean
    Private tdRejilla As TSRejilla
    Private sColumnaRejillaEnlazada As String
    Private bMostrarValorEspecial As Boolean
    Private oValorRealOculto As Object


    'Evento que provoca la presentación formateada de un valor no booleano
    Public Event FormatoEspecial(ByVal Valor As Object)

#Region "Propiedades"

    Public Property MostrarValorEspecial() As Boolean
        Get
            Return bMostrarValorEspecial
        End Get
        Set(ByVal Value As Boolean)
            bMostrarValorEspecial = Value
        End Set
    End Property

    Public Property ValorRealOculto() As Object
        Get
            Return oValorRealOculto
        End Get
        Set(ByVal Value As Object)
            oValorRealOculto = Value
        End Set
    End Property

    Public Property AbrirAlPresionarTecla() As Boolean
        Get
            Return bAbrirAlPresionarTecla
        End Get
        Set(ByVal Value As Boolean)
            bAbrirAlPresionarTecla = Value
        End Set
    End Property

    Public Property Rejilla() As TSRejilla
        Get
            Return tdRejilla
        End Get
        Set(ByVal value As TSRejilla)
            tdRejilla = value
        End Set
    End Property

    Public Property ColumnaEnlazada() As String
        Get
            Return sColumnaRejillaEnlazada
        End Get
        Set(ByVal value As String)
            sColumnaRejillaEnlazada = value
        End Set
    End Property

#End Region

    'Permite que se abra la lista al pulsar una tecla
    Private Sub tsDropDown_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Enter is left alone so it does not open the list. Marking the key handled stops the
        ' typed character from reaching the text.
        If sender.DroppedDown = False And bAbrirAlPresionarTecla And e.KeyChar <> ControlChars.Cr Then
            sender.OpenDropDown()
            e.Handled = True
        End If
    End Sub

    'Lanza el evento para presentar de forma especial un valor
    Public Sub CorreEventoFormatoEspecial(ByVal Valor As Object)
        ' A VB event can only be raised inside its declaring class, so outside code raises
        ' FormatoEspecial through this method.
        RaiseEvent FormatoEspecial(Valor)
    End Sub

    'Si el dropdown esta cerrado y se pulsa Abajo, se abre la lista.
    'Si se pulsa Supr se le da el valor Vacio al DropDown.
    Private Sub tsDropDown_KeyUp(ByVal sender As Object, ByVal e As _
          System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Keys.Down
                ' Down opens the list even when AbrirAlPresionarTecla is off.
                If sender.DroppedDown = False Then
                    sender.OpenDropDown()
                End If
            Case Keys.Delete
                'Si la propiedad Abrir solo si selecciono con espacio esta activa, entonces
                'el Supr sirve para quitar lo anterior.
                If sender.AbrirAlPresionarTecla = True Then
                    sender.valorrealoculto = ""
                    sender.VALUE = ""
                End If
        End Select
    End Sub

    'Evento que se lanza al soltar el raton en la lista
    Public Event VentanaCerrada(ByVal Sender As Object)

    ''' <summary>
    ''' Outside code raises VentanaCerrada through this method, passing its own sender.
    ''' </summary>
    Public Sub LanzaVentanaCerrada(ByVal Sender As Object)
        RaiseEvent VentanaCerrada(Sender)
    End Sub

End Class
