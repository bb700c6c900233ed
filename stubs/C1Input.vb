' Stand-in for ComponentOne's C1.Win.C1Input, which no registry serves here. Only the members that
' cyvezo and its host forms call are written, on top of the WinForms TextBox and Form.
Namespace C1.Win.C1Input

    <Flags()>
    Public Enum DropDownControlButtonFlags
        None = 0
        DropDown = 1
        UpDown = 2
    End Enum

    Public Enum FormatTypeEnum
        DefaultFormat
        GeneralNumber
        [Integer]
    End Enum

    ''' <summary>A text box holding a number: Value is the number shown, DBNull when it is empty.</summary>
    Public Class C1NumericEdit
        Inherits TextBox
        Implements System.ComponentModel.ISupportInitialize

        Public Property VisibleButtons As DropDownControlButtonFlags = DropDownControlButtonFlags.UpDown
        Public Property FormatType As FormatTypeEnum = FormatTypeEnum.DefaultFormat

        Public Property Value As Object
            Get
                Dim d As Decimal
                If Decimal.TryParse(Text, d) Then Return d
                Return DBNull.Value
            End Get
            Set(ByVal v As Object)
                If v Is Nothing OrElse IsDBNull(v) OrElse v.ToString = "" Then
                    Text = ""
                ElseIf FormatType = FormatTypeEnum.Integer Then
                    Text = Math.Round(CDec(v)).ToString("0")
                Else
                    Text = CDec(v).ToString()
                End If
            End Set
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>A text box holding a date: Value is the date shown, DBNull when it is empty.</summary>
    Public Class C1DateEdit
        Inherits TextBox

        Public Property Value As Object
            Get
                Dim d As Date
                If Date.TryParse(Text, d) Then Return d
                Return DBNull.Value
            End Get
            Set(ByVal v As Object)
                Text = If(v Is Nothing OrElse IsDBNull(v) OrElse v.ToString = "", "", CDate(v).ToString())
            End Set
        End Property
    End Class

    ''' <summary>A text box that opens its DropDownForm under itself.</summary>
    Public Class C1DropDownControl
        Inherits TextBox

        Private frmDropDown As DropDownForm
        Public Event DropDownClosed As EventHandler

        Public Property Value As Object
            Get
                Return Text
            End Get
            Set(ByVal v As Object)
                Text = If(v Is Nothing OrElse IsDBNull(v), "", v.ToString)
            End Set
        End Property

        Public Property DropDownForm As DropDownForm
            Get
                Return frmDropDown
            End Get
            Set(ByVal f As DropDownForm)
                frmDropDown = f
                If f IsNot Nothing Then f.OwnerControl = Me
            End Set
        End Property

        Public ReadOnly Property DroppedDown As Boolean
            Get
                Return frmDropDown IsNot Nothing AndAlso frmDropDown.Visible
            End Get
        End Property

        Public Sub OpenDropDown()
            If frmDropDown Is Nothing OrElse frmDropDown.Visible Then Exit Sub
            frmDropDown.OwnerControl = Me
            frmDropDown.StartPosition = FormStartPosition.Manual
            frmDropDown.Location = PointToScreen(New Point(0, Height))
            frmDropDown.Show()
            frmDropDown.LanzaOpen()
        End Sub

        Friend Sub LanzaDropDownClosed()
            RaiseEvent DropDownClosed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>The form a C1DropDownControl shows as its list.</summary>
    Public Class DropDownForm
        Inherits Form

        Public Property OwnerControl As C1DropDownControl
        Public Event Open As EventHandler

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            KeyPreview = True
        End Sub

        ' Like a list, it opens without taking the focus from its owner.
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Sub LanzaOpen()
            RaiseEvent Open(Me, EventArgs.Empty)
        End Sub

        Public Sub CloseDropDown()
            Hide()
            If OwnerControl IsNot Nothing Then OwnerControl.LanzaDropDownClosed()
        End Sub
    End Class

End Namespace
