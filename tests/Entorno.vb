Imports System.Collections.Concurrent
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Database, UI thread and dialog helpers shared by the tests.</summary>
Public Module Entorno

    ''' <summary>The test database: CYVEZO_CONEXION, by default the MariaDB that tests/run.sh brings up here.</summary>
    Public ReadOnly Property CadenaConexion As String
        Get
            Dim s As String = Environment.GetEnvironmentVariable("CYVEZO_CONEXION")
            If String.IsNullOrEmpty(s) Then s = "server=127.0.0.1;port=3307;user id=cyvezo;password=cyvezo;database=cyvezo_test;SslMode=None;CharSet=utf8mb4"
            Return s
        End Get
    End Property

    Public Function Conexion() As MySqlConnection
        Dim c As New MySqlConnection(CadenaConexion)
        c.Open()
        Return c
    End Function

    Public Sub Sql(ByVal ParamArray Sentencias() As String)
        Using c As MySqlConnection = Conexion()
            For Each s As String In Sentencias
                Using cmd As New MySqlCommand(s, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Function Valor(ByVal Consulta As String) As Object
        Using c As MySqlConnection = Conexion(), cmd As New MySqlCommand(Consulta, c)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function CarpetaTemporal() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "cyvezo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ' --- One UI thread for every form the tests build ---

    Private ReadOnly cola As New BlockingCollection(Of Action)
    Private hiloUi As Thread

    ''' <summary>Runs the action on the UI thread and rethrows what it threw.</summary>
    Public Sub EnUi(ByVal Accion As Action)
        SyncLock cola
            If hiloUi Is Nothing Then
                hiloUi = New Thread(Sub()
                                        For Each a As Action In cola.GetConsumingEnumerable()
                                            a()
                                        Next
                                    End Sub)
                hiloUi.IsBackground = True
                hiloUi.SetApartmentState(ApartmentState.STA)
                hiloUi.Start()
            End If
        End SyncLock
        Dim fallo As Exception = Nothing
        Using hecho As New ManualResetEventSlim
            cola.Add(Sub()
                         Try
                             Accion()
                         Catch ex As Exception
                             fallo = ex
                         Finally
                             Dialogos.Cierra()
                             hecho.Set()
                         End Try
                     End Sub)
            If Not hecho.Wait(180000) Then Throw New TimeoutException("La prueba de formulario no terminó")
        End Using
        If fallo IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(fallo).Throw()
    End Sub

    ''' <summary>Lets the form process its pending messages.</summary>
    Public Sub Bombea(Optional ByVal Veces As Integer = 5)
        For i As Integer = 1 To Veces
            Application.DoEvents()
            Thread.Sleep(10)
        Next
    End Sub

End Module

''' <summary>
''' Answers the modal windows (message boxes, lookup windows, dialogs) that a tested path opens.
''' Each expected window gets the next answer in the queue; one that finds no answer is closed with
''' Cancel and reported, so that no test hangs.
''' </summary>
Public Class Dialogos
    Private Shared ReadOnly respuestas As New Queue(Of Action(Of Form))
    Private Shared ReadOnly vistos As New HashSet(Of Form)
    Private Shared WithEvents reloj As System.Windows.Forms.Timer
    Public Shared ReadOnly Mensajes As New List(Of String)
    Public Shared ReadOnly Inesperados As New List(Of String)

    ''' <summary>The text of a message box form, or its caption for any other window.</summary>
    Public Shared Function Texto(ByVal f As Form) As String
        Dim campo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If campo Is Nothing Then Return f.Text
        Return CStr(campo.GetValue(f))
    End Function

    ''' <summary>Queues one answer; the action closes the window it is handed.</summary>
    Public Shared Sub Responde(ByVal Respuesta As Action(Of Form))
        Prepara()
        respuestas.Enqueue(Respuesta)
    End Sub

    ''' <summary>Queues a plain answer for a message box.</summary>
    Public Shared Sub Pulsa(ByVal Resultado As DialogResult)
        Responde(Sub(f) f.DialogResult = Resultado)
    End Sub

    Public Shared Sub Prepara()
        If reloj Is Nothing Then
            reloj = New System.Windows.Forms.Timer With {.Interval = 40}
        End If
        reloj.Start()
    End Sub

    Friend Shared Sub Cierra()
        If reloj IsNot Nothing Then reloj.Stop()
        Dim pendientes As Integer = respuestas.Count
        respuestas.Clear()
        vistos.Clear()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Dispose()
        Next
        If pendientes > 0 Then Inesperados.Add(pendientes & " respuesta(s) sin usar")
    End Sub

    ''' <summary>Clears what was seen; call at the start of a test that checks messages.</summary>
    Public Shared Sub Limpia()
        Mensajes.Clear()
        Inesperados.Clear()
        Prepara()
    End Sub

    Private Shared Sub reloj_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles reloj.Tick
        vistos.RemoveWhere(Function(x) x.IsDisposed OrElse Not x.Visible)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.Modal AndAlso f.Visible AndAlso Not vistos.Contains(f) Then
                vistos.Add(f)
                Dim ventana As Form = f
                Dim alOcultar As EventHandler = Nothing
                alOcultar = Sub(s, e2)
                                If Not ventana.Visible Then
                                    vistos.Remove(ventana)
                                    RemoveHandler ventana.VisibleChanged, alOcultar
                                End If
                            End Sub
                AddHandler ventana.VisibleChanged, alOcultar
                Mensajes.Add(Texto(f))
                If Environment.GetEnvironmentVariable("CYVEZO_VER_DIALOGOS") <> "" Then Console.Error.WriteLine("[dialogo] " & f.Text & ": " & Texto(f))
                If respuestas.Count > 0 Then
                    respuestas.Dequeue()(f)
                Else
                    Inesperados.Add(Texto(f))
                    f.DialogResult = DialogResult.Cancel
                End If
            End If
        Next
    End Sub
End Class
