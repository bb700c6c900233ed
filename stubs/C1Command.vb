' Stand-in for ComponentOne's C1.Win.C1Command, which no registry serves here. Only the members
' that cyvezo and its host forms call are written: a holder with a list of named commands that can
' be disabled or hidden.
Namespace C1.Win.C1Command

    Public Class C1Command
        Public Property Name As String = ""
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
    End Class

    Public Class C1CommandHolder
        Public ReadOnly Property Commands As New List(Of C1Command)
    End Class

End Namespace
