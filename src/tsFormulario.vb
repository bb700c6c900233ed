' Partial class whose constructor runs InitializeComponent and exposes a public clCyveZo field.
Imports MySql.Data.MySqlClient

Partial Public Class tsFormulario
    Public clCabecera As clCyveZo

    Public Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub

End Class
