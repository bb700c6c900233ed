''' <summary>Starts the example: the order form over the database named in App.config.</summary>
Public Module Programa
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New FormPedidos())
    End Sub
End Module
