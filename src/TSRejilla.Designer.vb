Partial Class TSRejilla
    Inherits C1.Win.C1TrueDBGrid.C1TrueDBGrid

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        Catch exc As Exception
            MsgBox(exc.Message)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Name = "TSRejilla"
    End Sub
End Class
