Imports cyvezo.clFuncionesGenericas

''' <summary>Fixed-width export and import, character sets, text, numbers, dates, tax ids and FEncS.</summary>
Public Class PruebasTextos

    ''' <summary>
    ''' Builds two rows that cover each case of the layout: strings with a length limit, a decimal,
    ''' a date, a boolean, and a byte array column that the export leaves out. The second row has a
    ''' CR/LF inside Nombre and nulls in the other columns.
    ''' </summary>
    Private Function Tabla() As DataTable
        Dim t As New DataTable("ARTICULOS")
        t.Columns.Add("Codigo", GetType(String)).MaxLength = 6
        t.Columns.Add("Nombre", GetType(String)).MaxLength = 12
        t.Columns.Add("Precio", GetType(Decimal))
        t.Columns.Add("Alta", GetType(Date))
        t.Columns.Add("Activo", GetType(Boolean))
        t.Columns.Add("Foto", GetType(Byte()))
        t.Rows.Add("A1", "Camión año", 12.5D, New Date(2024, 3, 9, 8, 7, 6), True, New Byte() {1})
        t.Rows.Add("B2", "Tuerca" & vbCrLf & "M8", 0.25D, DBNull.Value, DBNull.Value, Nothing)
        Return t
    End Function

    <Fact>
    Public Sub ExportaYLeeAnchoFijo()
        Dim d As String = CarpetaTemporal()
        Dim f As String = Path.Combine(d, "t.txt")
        ' Each column's start is the sum of the widths before it: Codigo 0 and 6, Nombre 6 and 12,
        ' Precio 18 and 25, Alta 43 and 19, Activo 62 and 1. String widths come from MaxLength.
        TablaATxt(Tabla(), f, False, "3")
        Dim lineas() As String = File.ReadAllLines(f)
        Assert.Equal("VERSION:3|TABLA:ARTICULOS|CAMPOS:Codigo:SYSTEM.STRING(0;6),Nombre:SYSTEM.STRING(6;12),Precio:SYSTEM.DECIMAL(18;25),Alta:SYSTEM.DATETIME(43;19),Activo:SYSTEM.BOOLEAN(62;1),", lineas(0))
        ' Each value is padded to its width, the date is written day first, and True is written as
        ' V.
        Assert.Equal("A1    Camión año  12.5                     09/03/2024 08:07:06V", lineas(1))
        ' On reading back, the CR/LF is dropped from Nombre, the null date stays DBNull and the
        ' null boolean becomes False.
        Dim t As DataTable = TxtATablaNueva(f)
        Assert.Equal({"Codigo", "Nombre", "Precio", "Alta", "Activo"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal("Camión año", t.Rows(0)("Nombre"))
        Assert.Equal(12.5D, t.Rows(0)("Precio"))
        Assert.Equal(New Date(2024, 3, 9, 8, 7, 6), t.Rows(0)("Alta"))
        Assert.Equal(True, t.Rows(0)("Activo"))
        Assert.Equal("TuercaM8", t.Rows(1)("Nombre"))
        Assert.True(IsDBNull(t.Rows(1)("Alta")))
        Assert.Equal(False, t.Rows(1)("Activo"))
        ' A DataSet, written in Roman8 (its unaccented vowels) and read back from it.
        Dim ds As New DataSet
        ds.Tables.Add(Tabla())
        Dim f2 As String = Path.Combine(d, "ds.txt")
        DataSetATxt(ds, f2, True)
        ' The file is read as ISO-8859-1 (code page 28591), where an ó written as Windows text
        ' would show.
        Assert.DoesNotContain("ó", File.ReadAllText(f2, Text.Encoding.GetEncoding(28591)))
        Dim t2 As DataTable = TxtATablaNueva(f2, True)
        ' Only the vowel loses its accent; the ñ comes back.
        Assert.Equal("Camion año", t2.Rows(0)("Nombre"))
        ' Each table's header starts its positions at 0.
        Dim otra As DataTable = Tabla()
        otra.TableName = "OTRA"
        ds.Tables.Add(otra)
        DataSetATxt(ds, f2)
        Assert.StartsWith("TABLA:OTRA|CAMPOS:Codigo:SYSTEM.STRING(0;6),", File.ReadAllLines(f2)(3))
        ' A column type the layout does not take.
        Dim mala As New DataTable("M")
        mala.Columns.Add("G", GetType(Guid))
        ' The message names the column whose type cannot be written.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() TablaATxt(mala, Path.Combine(d, "m.txt")))
        Assert.Contains("TIPO NO SOPORTADO G", ex.Message)
        ' A failed export or import leaves its file closed, free to be written again at once.
        Dim libre = Sub(fichero As String) File.WriteAllText(fichero, "")
        libre(Path.Combine(d, "m.txt"))
        Dim dsMala As New DataSet
        dsMala.Tables.Add(mala)
        Assert.ThrowsAny(Of Exception)(Sub() DataSetATxt(dsMala, Path.Combine(d, "m.txt")))
        libre(Path.Combine(d, "m.txt"))
        Dim corta As String = Path.Combine(d, "corta.txt")
        ' The header declares a width of 25, but the data line is only two characters long, so
        ' reading it fails.
        File.WriteAllText(corta, "TABLA:X|CAMPOS:N:SYSTEM.INT32(0;25)," & vbCrLf & "12" & vbCrLf)
        Assert.ThrowsAny(Of Exception)(Function() TxtATablaNueva(corta))
        libre(corta)
        File.WriteAllText(corta, "TABLA:X|CAMPOS:N:SYSTEM.INT32(0;25)," & vbCrLf & "12" & vbCrLf)
        Assert.ThrowsAny(Of Exception)(Sub() TxtATabla(New DataTable, Nothing, corta))
        libre(corta)
        ' TxtATablaConIndices (its adapter left out, so only the reading runs) finds the row of
        ' index fields named in another order than the file's.
        Dim destino As DataTable = Tabla()
        ' The table starts with two rows and ends with three, so the reading changed it before the
        ' missing adapter raised.
        Assert.ThrowsAny(Of Exception)(Sub() TxtATablaConIndices(destino, Nothing, f, {"Nombre", "Codigo"}, "Nombre = $Nombre AND Codigo = $Codigo"))
        Assert.Equal(3, destino.Rows.Count)
        libre(f)
        ' A string with no length limit is left out, as a long one is.
        Dim sinLimite As New DataTable("L")
        sinLimite.Columns.Add("Texto", GetType(String))
        sinLimite.Columns.Add("N", GetType(Integer))
        sinLimite.Rows.Add("x", 1)
        TablaATxt(sinLimite, Path.Combine(d, "l.txt"))
        ' Texto has no MaxLength, so only N is written, starting at 0.
        Assert.Equal("TABLA:L|CAMPOS:N:SYSTEM.INT32(0;25),", File.ReadAllLines(Path.Combine(d, "l.txt"))(0))
        ' Shown to a user, an unsupported column is reported once, not once a row.
        mala.Rows.Add(Guid.NewGuid())
        mala.Rows.Add(Guid.NewGuid())
        EnUi(Sub()
                 Dialogos.Limpia()
                 Dialogos.Pulsa(DialogResult.OK)
                 ' The Finally block puts EsServicio back so later tests run in service mode
                 ' again.
                 EsServicio = False
                 Try
                     TablaATxt(mala, Path.Combine(d, "m.txt"))
                 Finally
                     EsServicio = True
                 End Try
                 Assert.Equal({"TIPO NO SOPORTADO G"}, Dialogos.Mensajes)
             End Sub)
    End Sub

    <Fact>
    Public Sub CharConverterEntreWindowsYRoman8()
        Dim d As String = CarpetaTemporal()
        Dim f As String = Path.Combine(d, "c.txt")
        File.WriteAllText(f, "Año ñú Ç")
        Dim otro As String = Path.Combine(d, "r8.txt")
        ' With a fourth argument the result goes to that file and the source is left as it was;
        ' with three, the file is converted in place.
        CharConverter("WINDOWS", "ROMAN8", f, otro)
        Assert.Equal("Año ñú Ç", File.ReadAllText(f))
        Dim r8 As String = File.ReadAllText(otro)
        Assert.DoesNotContain("ñ", r8)
        ' The names of the character sets are accepted in lower case.
        CharConverter("roman8", "windows", otro)
        Assert.Equal("Año ñú Ç", File.ReadAllText(otro))
        ' ROMAN8SA drops the accents of the vowels; read as Roman8 the rest comes back.
        CharConverter("WINDOWS", "ROMAN8SA", f)
        CharConverter("ROMAN8", "WINDOWS", f)
        ' ROMAN8SA turned ú into u, while ñ and Ç survive the round trip.
        Assert.Equal("Año ñu Ç", File.ReadAllText(f))
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() CharConverter("EBCDIC", "WINDOWS", f))
        Assert.Equal("Juego de caracteres origen erróneo.", ex.Message)
    End Sub

    <Fact>
    Public Sub Textos()
        Assert.Equal(3, Numero_Caracteres(" a*b**", "*"))
        Assert.Equal("00042", rellena("I", "42", 5, "0"))
        ' "D" drops the leading space and pads on the right; in the next line, a text longer than
        ' the width keeps its first five characters.
        Assert.Equal("42   ", rellena("D", " 42", 5, " "))
        Assert.Equal("12345", rellena("I", "1234567", 5, "0"))
        Assert.Equal("414243", StringToHex("ABC"))
        Assert.Equal("ABC", HexToString("414243"))
        ' A code below 16 keeps two digits, so the text comes back whole.
        Assert.Equal("A" & vbTab & "B", HexToString(StringToHex("A" & vbTab & "B")))
        Dim r As New StreamReader(StringToStream("hola"))
        Assert.Equal("hola", r.ReadToEnd())
        Assert.Equal({"Consultar", "Nuevos", "Eliminar", "Modificar", "Otros"}, EnumToArrayString(GetType(clCyveZo.TiposPermisosEnum)))
        Dim m() As String = Nothing
        ' The array starts as Nothing and grows by one element with each call.
        AñadeStringACola(m, "a")
        AñadeStringACola(m, "b")
        Assert.Equal({"a", "b"}, m)
        ' Removes the element at index 1, here "b".
        Assert.Equal({"a", "c"}, EliminaElementoMatrizStrings({"a", "b", "c"}, 1))
        Assert.True(arraysIguales(New Byte() {1, 2}, New Byte() {1, 2}))
        Assert.False(arraysIguales(New Byte() {1, 2}, New Byte() {1, 3}))
        ' Nothing and an empty array do not count as equal.
        Assert.False(arraysIguales(Nothing, New Byte() {}))
        ' Each byte becomes two lower-case hex digits: 10 gives 0a and 255 gives ff.
        Assert.Equal("0aff", ByteArrayAString(New Byte() {10, 255}))
    End Sub

    <Fact>
    Public Sub Numeros()
        ' A negative place count rounds to decimals, as in 1.2345 to 1.23; a positive one rounds
        ' to tens and hundreds, as in 1234.5 to 1200.
        Assert.Equal(1.23, RED(1.2345, -2))
        Assert.Equal(1200.0, RED(1234.5, 2))
        Assert.Equal(3.0, ValorN("3"))
        ' Text that is not a number gives 0.
        Assert.Equal(0.0, ValorN("x"))
        ' The same seed gives the same sequence of numbers in (0, 1).
        Dim a As Double = FRndL(12345), b As Double = FRndL(0)
        Assert.Equal(a, FRndL(12345))
        Assert.Equal(b, FRndL(0))
        Assert.InRange(a, 0.0, 1.0)
        Assert.NotEqual(a, b)
    End Sub

    <Fact>
    Public Sub Fechas()
        Dim f As New Date(2009, 1, 5, 7, 8, 9)
        Assert.Equal("20090105", DateToString(f))
        Assert.Equal("20090105070809", DateTimeToString(f))
        Assert.Equal("07:08:09", TimeToString(f))
        ' Accepts dashed, eight-digit and fourteen-digit forms.
        Assert.Equal(New Date(2009, 1, 5), StringToDate("2009-01-05"))
        Assert.Equal(New Date(2009, 1, 5), StringToDate("20090105"))
        Assert.Equal(f, StringToDate("20090105070809"))
        Assert.Equal("20090105070809", FechaHoraMySQL(f))
        ' FechaSQL puts the day first without padding, while FechaAccess puts the month first
        ' between # signs.
        Assert.Equal("5/1/2009", FechaSQL(f))
        Assert.Equal("#1/5/2009#", FechaAccess(f))
        ' Mode 0 separates with single spaces, mode 1 with three spaces, and mode 2 gives the
        ' numeric form.
        Assert.Equal("5 de Enero de 2009", FechaEnCastellano(f, 0))
        Assert.Equal("5   de   Enero   de   2009", FechaEnCastellano(f, 1))
        Assert.Equal("05/01/2009 07:08:09", FechaEnCastellano(f, 2))
        Assert.Equal("Diciembre", MesEnCastellano(New Date(2020, 12, 1)))
        Assert.Equal("2009_01_05_07_08_09", FechaHoraAString(f))
        Assert.Equal(f, StringAFechaHora("2009_01_05_07_08_09"))
        ' A text with too few parts raises an error.
        Assert.ThrowsAny(Of Exception)(Function() StringAFechaHora("2009_01"))
    End Sub

    <Fact>
    Public Sub LetraDelNifYJalberen()
        ' Dots and leading zeros are removed, leaving eight digits, before the letter is added.
        Assert.Equal("12345678Z", CalculoLetraCif("12.345.678"))
        Assert.Equal("12345678Z", CalculoLetraCif("0012345678"))
        ' An initial letter is upper-cased and the dash is dropped, with no letter appended.
        Assert.Equal("X1234", CalculoLetraCif("x-1234"))
        Assert.Equal("", CalculoLetraCif(""))
        Assert.Equal("441696", CodJalberen("AB"))
        Assert.Equal("0", CodJalberen(""))
    End Sub

    <Fact>
    Public Sub FEncSCifraYDescifra()
        For Each texto As String In {"Hola123", "zZ09"}
            ' Both alphabets are [AN], so the result keeps the length and stays alphanumeric. The
            ' negated key reverses it, and the class's own FEncS gives the same results.
            Dim cifrado As String = FEncS(texto, "[AN]", "[AN]", 197312220)
            Assert.NotEqual(texto, cifrado)
            Assert.Equal(texto.Length, cifrado.Length)
            Assert.True(cifrado.All(Function(ch) Char.IsLetterOrDigit(ch)))
            Assert.Equal(texto, FEncS(cifrado, "[AN]", "[AN]", -197312220))
            Assert.Equal(cifrado, clCyveZo.FEncS(texto, "[AN]", "[AN]", 197312220))
            Assert.Equal(texto, clCyveZo.FEncS(cifrado, "[AN]", "[AN]", -197312220))
        Next
        ' The key 0 expands the alphabets; a short key or a letter outside the alphabet is an error.
        Assert.Equal("0123456789x", FEncS("[N]x", "", "", 0))
        ' The letter a is outside the [N] alphabet.
        Assert.ThrowsAny(Of Exception)(Function() FEncS("a", "[N]", "[N]", 197312220))
        Assert.ThrowsAny(Of Exception)(Function() FEncS("1", "[N]", "[N]", 5))
    End Sub

End Class
