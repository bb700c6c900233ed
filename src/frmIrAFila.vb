''' <summary>
''' Dialog that reports OK or Cancel through DialogResult and keeps the Fila value between 1 and
''' Maximo when Fila loses focus.
''' </summary>
Public Class frmIrAFila

    Friend Maximo As Integer

    Private Sub Aceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Aceptar.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancelar.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub frmIrAFila_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

    End Sub

    Private Sub Fila_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Fila.LostFocus
        ' With Maximo 50, a value of 80 becomes 50 and 0 becomes 1; if Maximo is below 1, the
        ' result is always 1.
        Fila.Value = Math.Max(1, Math.Min(Fila.Value, Maximo))
    End Sub
End Class
