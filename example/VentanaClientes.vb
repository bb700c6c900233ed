''' <summary>The lookup window for customers: a TSRejilla named tdRejilla and an Aceptar button.</summary>
Public Class VentanaClientes
    Inherits Form

    Public tdRejilla As New TSRejilla With {.Name = "tdRejilla", .Location = New Point(8, 8), .Size = New Size(360, 200), .SoloLectura = True}
    Public Aceptar As New Button With {.Name = "Aceptar", .Text = "Aceptar", .Location = New Point(8, 215)}

    Public Sub New()
        Text = "Clientes"
        KeyPreview = True
        ClientSize = New Size(376, 245)
        Controls.AddRange(New Control() {tdRejilla, Aceptar})
    End Sub
End Class
