' Button that handles left-button window messages itself: a press or double-click shows a pressed
' look through Flat style and is kept from the base button, a release while pressed restores
' Standard style and raises BotonClick, and leaving the control cancels the press. Any exception
' is shown in a message box.
Partial Public Class TsBoton
    Inherits System.Windows.Forms.Button

    ''' <summary>
    ''' Set on press and cleared on release or mouse leave, so a release raises BotonClick only
    ''' while it is True.
    ''' </summary>
    Private bClick As Boolean = False
    Public Event BotonClick(ByVal sender As System.Object)

    Public Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            Const WM_MOUSEMOVE As Int32 = 512
            Const WM_MOUSELEAVE As Int32 = 675
            Const WM_LBUTTONDOWN As Int32 = 513
            Const WM_LBUTTONDBLCLK As Int32 = 515
            Const WM_LBUTTONUP As Int32 = 514

            If Me.Enabled And ((m.Msg = WM_LBUTTONDBLCLK) Or (m.Msg = WM_LBUTTONDOWN)) Then
                bClick = True
                Me.FlatStyle = Windows.Forms.FlatStyle.Flat
                ' Returning here means the base button never receives the press.
                Exit Sub
            ElseIf Me.Enabled And m.Msg = WM_LBUTTONUP And bClick Then
                bClick = False
                Me.FlatStyle = Windows.Forms.FlatStyle.Standard
                RaiseEvent BotonClick(Me)
            ElseIf Me.Enabled And m.Msg = WM_MOUSELEAVE And bClick Then
                Me.FlatStyle = Windows.Forms.FlatStyle.Standard
                bClick = False
            ElseIf Me.Enabled And m.Msg = WM_MOUSEMOVE And bClick Then
                Me.FlatStyle = Windows.Forms.FlatStyle.Flat
            End If
            MyBase.WndProc(m)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "tsboton wndproc")
        End Try
    End Sub
End Class
