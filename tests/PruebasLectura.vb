''' <summary>Ttag and reading records from MariaDB.</summary>
Public Class PruebasLectura

    <Fact>
    Public Sub Ttag_LeeElValorDeUnaClave()
        Dim tag As String = "NBD:Codigo|IND:3|CIN:S"
        ' Ttag returns the value that follows "key:" in a list of pairs split by |.
        Assert.Equal("Codigo", clFuncionesGenericas.Ttag(tag, "NBD"))
        Assert.Equal("3", clFuncionesGenericas.Ttag(tag, "IND"))
        ' A key absent from the tag gives an empty string, not Nothing.
        Assert.Equal("", clFuncionesGenericas.Ttag(tag, "SIG"))
        ' The key must match whole: "IN" is not "IND" nor "CIN".
        Assert.Equal("", clFuncionesGenericas.Ttag(tag, "IN"))
        ' Another separator between key and value.
        Assert.Equal("Codigo", clFuncionesGenericas.Ttag("NBD=Codigo|IND=3", "NBD", "="))
        Assert.Equal("3", clFuncionesGenericas.Ttag("NBD=Codigo|IND=3", "IND", "="))
        ' The key is found and cut out whatever its case.
        Assert.Equal("1", clFuncionesGenericas.Ttag("NBD:Nombre|IND:1", "ind"))
        Assert.Equal("1", clFuncionesGenericas.Ttag("NBD=Nombre|IND=1", "ind", "="))
    End Sub

    ''' <summary>
    ''' Empties Articulos and inserts one row for each literal VALUES list given.
    ''' </summary>
    Private Sub Articulos(ByVal ParamArray Filas() As String)
        Sql("DELETE FROM Articulos")
        For Each f As String In Filas
            Sql("INSERT INTO Articulos VALUES (" & f & ")")
        Next
    End Sub

    <Fact>
    Public Sub LeeRegistro_LeeIncrementaYGuarda()
        Articulos("'A1','Uno',5", "'A2','Dos',NULL")
        Using c As MySqlConnection = Conexion()
            Dim r As DataRow = clFuncionesGenericas.Lee_Registro(c, "Articulos", "Codigo='A1'")
            Assert.Equal("Uno", r("Nombre"))
            ' A condition with no matching row gives Nothing instead of throwing.
            Assert.Null(clFuncionesGenericas.Lee_Registro(c, "Articulos", "Codigo='ZZ'"))
            ' Counter incremented and saved; a NULL counter starts at 0.
            r = clFuncionesGenericas.Lee_Registro(c, "Articulos", "Codigo='A1'", "Contador", 1, True)
            ' Given the field to increment, the step and the save flag, Contador 5 plus 1 comes
            ' back as 6 in the row and, with True, is stored in the table as well.
            Assert.Equal(6, CInt(r("Contador")))
            ' A2's NULL Contador counts as 0, so a step of 2 stores 2.
            clFuncionesGenericas.Lee_Registro(c, "Articulos", "Codigo='A2'", "Contador", 2, True)
            ' Incremented without saving leaves the database alone.
            clFuncionesGenericas.Lee_Registro(c, "Articulos", "Codigo='A1'", "Contador", 1, False)
        End Using
        ' A1 is still 6 after the unsaved increment.
        Assert.Equal(6, CInt(Valor("SELECT Contador FROM Articulos WHERE Codigo='A1'")))
        Assert.Equal(2, CInt(Valor("SELECT Contador FROM Articulos WHERE Codigo='A2'")))
    End Sub

    <Fact>
    Public Sub LeeRegistrosYSQL_FiltranYOrdenan()
        Articulos("'B','Beta',2", "'A','Alfa',1", "'C','Gamma',3")
        Using c As MySqlConnection = Conexion()
            ' The filter keeps Contador above 1 (B and C), and the order argument sorts them by
            ' Codigo descending.
            Dim t As DataTable = clFuncionesGenericas.LeeRegistrosMYSQL(c, "Articulos", "Contador>1", "Codigo DESC")
            Assert.Equal({"C", "B"}, t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Codigo"))).ToArray())
            Assert.Equal(3, clFuncionesGenericas.LeeRegistrosMYSQL(c, "Articulos").Rows.Count)
            ' Double quotes in the SQL are turned into single ones.
            t = clFuncionesGenericas.LeeRegistrosSQLMySQL(c, "SELECT Nombre FROM Articulos WHERE Codigo=""A""")
            Assert.Equal("Alfa", t.Rows(0)(0))
            ' LeeRegistroSQLMySQL returns the first row of the result, here Gamma, which has the
            ' highest Contador.
            Assert.Equal("Gamma", clFuncionesGenericas.LeeRegistroSQLMySQL(c, "SELECT * FROM Articulos ORDER BY Contador DESC")("Nombre"))
            Assert.Null(clFuncionesGenericas.LeeRegistroSQLMySQL(c, "SELECT * FROM Articulos WHERE 1=0"))
            Assert.Equal("Alfa", clFuncionesGenericas.LeeRegistroMySQL(c, "Articulos", "Contador=1")("Nombre"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaErronea_LanzaConSuSQL()
        Assert.True(clFuncionesGenericas.EsServicio)
        Using c As MySqlConnection = Conexion()
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() clFuncionesGenericas.LeeRegistroSQLMySQL(c, "SELECT * FROM NoExiste"))
            ' Each failure message names what failed: a whole statement after "SQL: ", a table
            ' after "FROM: ".
            Assert.Contains("SQL: SELECT * FROM NoExiste", ex.Message)
            ex = Assert.ThrowsAny(Of Exception)(Function() clFuncionesGenericas.LeeRegistrosMYSQL(c, "NoExiste", "a=1"))
            Assert.Contains("FROM: NoExiste", ex.Message)
            ex = Assert.ThrowsAny(Of Exception)(Function() clFuncionesGenericas.Lee_Registro(c, "NoExiste", "a=1"))
            Assert.Contains("FROM: NoExiste", ex.Message)
        End Using
    End Sub

End Class
