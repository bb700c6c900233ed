Imports cyvezo.clFuncionesGenericas

''' <summary>Files, folder copy, data tables, PDF viewing, process and form helpers.</summary>
Public Class PruebasFicheros

    ''' <summary>
    ''' Creates the parent folder first, so nested paths such as sub/b.txt can be written, and
    ''' returns the path for use in the asserts.
    ''' </summary>
    Private Function Escribe(ByVal Ruta As String, ByVal Texto As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(Ruta))
        File.WriteAllText(Ruta, Texto)
        Return Ruta
    End Function

    <Fact>
    Public Sub Ficheros()
        Dim d As String = CarpetaTemporal()
        Dim a As String = Escribe(Path.Combine(d, "a.txt"), "uno" & vbLf & "dos")
        Dim b As String = Escribe(Path.Combine(d, "sub", "b.txt"), "abc")
        File.SetLastWriteTime(a, New Date(2020, 1, 1))
        File.SetLastWriteTime(b, New Date(2010, 1, 1))
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", HashdeFichero(b))
        Assert.Equal(Text.Encoding.ASCII.GetBytes("abc"), FicheroAArrayBytes(b))
        ' FicheroTxtAString returns the lines joined with CRLF plus a trailing CRLF, even though
        ' the file has a single LF and no final newline.
        Assert.Equal("uno" & vbCrLf & "dos" & vbCrLf, FicheroTxtAString(a))
        ' The array starts as Nothing and ObtieneFicherosRecursivo fills it through the argument.
        Dim todos() As String = Nothing
        ObtieneFicherosRecursivo(d, todos)
        ' Sorting by length puts the top-level a before the nested b, so the order of the search
        ' itself plays no part in the check.
        Assert.Equal({a, b}, todos.OrderBy(Function(x) x.Length).ToArray())
        Assert.Equal(2, ObtieneNumeroFicheros(d))
        Escribe(Path.Combine(d, "c.txt"), "c")
        ' a is dated 2020 and c.txt, written just now, carries the current time, so the expected
        ' {a, c} shows the list sorted oldest first and limited to the top folder.
        Assert.Equal({a, Path.Combine(d, "c.txt")}, ListaFicherosPorFecha(d, "*.txt").Cast(Of String).ToArray())
        ' A backslash path, as the code writes them, creates each level.
        CreaEstructuraDirectorio(d & "\x\y\z")
        Assert.True(Directory.Exists(Path.Combine(d, "x", "y", "z")))
        ' A missing file throws instead of giving an empty array.
        Assert.ThrowsAny(Of Exception)(Function() FicheroAArrayBytes(Path.Combine(d, "no.txt")))
    End Sub

    <Fact>
    Public Sub CopiaDirectorioConProgresoYCancelacion()
        Dim origen As String = CarpetaTemporal()
        Escribe(Path.Combine(origen, "1.txt"), "uno")
        Escribe(Path.Combine(origen, "2.txt"), "dos")
        Escribe(Path.Combine(origen, "s", "3.txt"), "tres")
        Dim destino As String = Path.Combine(CarpetaTemporal(), "copia")
        ' An existing 2.txt with other text shows that this call overwrites.
        Escribe(Path.Combine(destino, "2.txt"), "viejo")
        Dim etiqueta As New Label, barra As New ProgressBar
        CopiaDirectorio(origen, destino, True, True, etiqueta, barra)
        Assert.Equal("tres", File.ReadAllText(Path.Combine(destino, "s", "3.txt")))
        Assert.Equal("dos", File.ReadAllText(Path.Combine(destino, "2.txt")))
        ' Maximum and Value both end at 3, one step per copied file, the sub-folder file included.
        Assert.Equal(3, barra.Maximum)
        Assert.Equal(3, barra.Value)
        Assert.StartsWith("Copiando ", etiqueta.Text)
        ' Not recursive, not overwriting.
        Dim otro As String = Path.Combine(CarpetaTemporal(), "otro")
        Escribe(Path.Combine(otro, "2.txt"), "viejo")
        CopiaDirectorio(origen, otro, False, False)
        Assert.Equal("viejo", File.ReadAllText(Path.Combine(otro, "2.txt")))
        Assert.False(Directory.Exists(Path.Combine(otro, "s")))
        ' A file that cannot be written stops the copy, or is skipped when asked.
        Dim bloqueado As String = CarpetaTemporal()
        ' A dangling symbolic link named 1.txt cannot be written through, because its target
        ' folder does not exist.
        Process.Start("ln", "-s /no-existe/x " & Path.Combine(bloqueado, "1.txt")).WaitForExit()
        Assert.ThrowsAny(Of Exception)(Sub() CopiaDirectorio(origen, bloqueado, False, True))
        ' With OmitirBloqueados the failing 1.txt is skipped and the other files are still copied.
        CopiaDirectorio(origen, bloqueado, False, True, OmitirBloqueados:=True)
        Assert.True(File.Exists(Path.Combine(bloqueado, "2.txt")))
        ' The bar's "CANCELAR" tag stops it after the file being copied.
        Dim cancelada As String = Path.Combine(CarpetaTemporal(), "c")
        Dim barra2 As New ProgressBar
        ' The first label update sets the cancel tag, so only one or two files are copied before
        ' the copy stops.
        AddHandler etiqueta.TextChanged, Sub() barra2.Tag = "CANCELAR"
        CopiaDirectorio(origen, cancelada, True, True, etiqueta, barra2)
        Assert.InRange(Directory.GetFiles(cancelada, "*", SearchOption.AllDirectories).Length, 1, 2)
    End Sub

    <Fact>
    Public Sub TablasDeDatos()
        Dim t As New DataTable
        t.Columns.Add("Codigo")
        t.Columns.Add("N", GetType(Integer))
        t.Rows.Add("a", 1)
        t.Rows.Add("B", 2)
        t.Rows.Add("c", 3)
        t.AcceptChanges()
        ' The filter finds "B" for 'b' because DataTable comparisons ignore case by default.
        Assert.Equal(1, SeleccionaRegistros(t, "Codigo = 'b'").Count)
        ' A malformed filter must surface as exactly Exception, since Assert.Throws does not
        ' accept subclasses.
        Assert.Throws(Of Exception)(Function() SeleccionaRegistros(t, "Codigo = = 1"))
        t.Rows(0).Delete()
        ' Three rows with one deleted leave two.
        Assert.Equal(2, FilasNoEliminadas(t))
        Dim otra As New DataTable
        otra.Columns.Add("N", GetType(Integer))
        otra.Columns.Add("Extra")
        Dim r As DataRow = otra.NewRow()
        ' A column the source lacks makes the copy partial.
        Assert.False(CopiaRegistro(t.Rows(1), r))
        ' The shared column N is still copied, giving 2 from row B.
        Assert.Equal(2, r("N"))
        Dim r2 As DataRow = t.NewRow()
        Assert.True(CopiaRegistro(t.Rows(2), r2))
        Assert.Equal("c", r2("Codigo"))
    End Sub

    <Fact>
    Public Sub VisualizarPdfCopiaAlTemporal()
        Dim d As String = CarpetaTemporal()
        Dim pdf As String = Escribe(Path.Combine(d, "factura.pdf"), "%PDF-1.4")
        Dim temporal As String = Path.Combine(d, "tmp")
        ' The temporary folder already holds a stale copy and a file with the name the new copy
        ' will take.
        Escribe(Path.Combine(temporal, "viejo.pdf"), "x")
        Escribe(Path.Combine(temporal, "factura-1.pdf"), "x")
        EnUi(Sub()
                 Dialogos.Limpia()
                 ' Mono's runtime refuses to start a document that is not executable ("Access
                 ' denied") instead of handing it to a viewer; its box is answered here.
                 If Type.GetType("Mono.Runtime") IsNot Nothing Then Dialogos.Pulsa(DialogResult.OK)
                 VisualizarPdf(temporal, pdf, True)
             End Sub)
        ' The old copies go, and the copy takes the first free number.
        Assert.False(File.Exists(Path.Combine(temporal, "viejo.pdf")))
        ' Both older files are cleared, so number 1 is free again and the new copy takes it, with
        ' the PDF's contents.
        Assert.Equal({"factura-1.pdf"}, Directory.GetFiles(temporal).Select(Function(x) Path.GetFileName(x)).ToArray())
        Assert.Equal("%PDF-1.4", File.ReadAllText(Path.Combine(temporal, "factura-1.pdf")))
    End Sub

    <Fact>
    Public Sub ProcesoSistemaYFormulario()
        ' This test run is the only process of its name here.
        Assert.Equal(Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1, PrevInstance())
        ' PrevInstance must agree with whether another process shares this one's name, and on Unix
        ' GetWinVersion must return "S.O desconocido".
        Assert.Equal(If(Environment.OSVersion.Platform = PlatformID.Unix, "S.O desconocido", GetWinVersion()), GetWinVersion())
        EnUi(Sub()
                 Dim f As New Form
                 Dim barra As Object = New ToolBar With {.Dock = DockStyle.None, .Top = 40, .Left = 30}
                 ' AgregaBarraGenerica must put the bar on the form, move it to the top-left
                 ' corner and anchor it left and top, overriding the position set above.
                 AgregaBarraGenerica(f, barra)
                 Assert.Same(f, barra.Parent)
                 Assert.Equal(0, CInt(barra.Top))
                 Assert.Equal(0, CInt(barra.Left))
                 Assert.Equal(AnchorStyles.Left Or AnchorStyles.Top, CType(barra.Anchor, AnchorStyles))
             End Sub)
    End Sub

End Class
