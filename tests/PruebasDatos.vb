Imports cyvezo.clFuncionesGenericas

''' <summary>Running SQL, updating records, fills and updates, built commands, menu permissions.</summary>
Public Class PruebasDatos

    ''' <summary>
    ''' Empties Articulos and inserts one row for each argument, each argument being the literal
    ''' VALUES list of a row, so every test starts from exactly the rows it names; for example
    ''' "'A','Uno',1" gives Codigo A, Nombre Uno and Contador 1.
    ''' </summary>
    Private Sub Articulos(ByVal ParamArray Filas() As String)
        Sql("DELETE FROM Articulos")
        For Each f As String In Filas
            Sql("INSERT INTO Articulos VALUES (" & f & ")")
        Next
    End Sub

    ''' <summary>
    ''' Reads one article's Nombre through Valor and returns it as an Object, so assertions compare
    ''' it directly with a string.
    ''' </summary>
    Private Function Nombre(ByVal Codigo As String) As Object
        Return Valor("SELECT Nombre FROM Articulos WHERE Codigo='" & Codigo & "'")
    End Function

    <Fact>
    Public Sub EjecutaSqlMySQLConTextoYConComando()
        Articulos("'A','Uno',1")
        ' The connection is built but not opened, which is the case where EjecutaSqlMySQL has to
        ' open it and close it again itself.
        Using c As New MySqlConnection(CadenaConexion)
            ' A closed connection is opened and closed again; double quotes become single ones.
            Assert.True(EjecutaSqlMySQL(c, "UPDATE Articulos SET Nombre=""Dos"" WHERE Codigo=""A"""))
            Assert.Equal(ConnectionState.Closed, c.State)
            Assert.Equal("Dos", Nombre("A"))
            ' Kept when asked: here the double quotes delimit a string MariaDB takes as such.
            EjecutaSqlMySQL(c, "UPDATE Articulos SET Nombre=""it's"" WHERE Codigo='A'", False, False)
            Assert.Equal("it's", Nombre("A"))
            ' The command form.
            Dim cmd As New MySqlCommand("UPDATE Articulos SET Contador=Contador+1")
            Assert.True(EjecutaSqlMySQL(c, cmd))
            ' The seeded row has Contador 1, so one increment through the command form must read
            ' back 2.
            Assert.Equal(2, CInt(Valor("SELECT Contador FROM Articulos")))
            ' With a table that does not exist, the command form must throw rather than return
            ' False, and the message must carry the missing table's name.
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() EjecutaSqlMySQL(c, New MySqlCommand("UPDATE NoExiste SET a=1"), False, 0))
            Assert.Contains("NoExiste", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub EjecutaSqlConTransaccionMySQLDelLlamanteYPropia()
        Articulos("'A','Uno',1")
        ' BeginTransaction is called on it straight away, so Conexion hands back an open
        ' connection.
        Using c As MySqlConnection = Conexion()
            ' The caller's transaction: nothing stays if the caller rolls back.
            Dim t As MySqlTransaction = c.BeginTransaction()
            EjecutaSqlConTransaccionMySQL(c, "UPDATE Articulos SET Nombre='Tx' WHERE Codigo='A'", t)
            t.Rollback()
            Assert.Equal("Uno", Nombre("A"))
            ' With Nothing for the transaction, a failing statement must surface in the exception
            ' message after "SQL: ", so the text that failed can be read.
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() EjecutaSqlConTransaccionMySQL(c, "UPDATE NoExiste SET a=1", Nothing))
            Assert.Contains("SQL: UPDATE NoExiste", ex.Message)
            ' Its own transaction: committed, or rolled back on an error.
            Assert.True(EjecutaSqlConTransaccionMySQL(c, New MySqlCommand("UPDATE Articulos SET Nombre=""Propia"" WHERE Codigo='A'")))
            Assert.Equal("Propia", Nombre("A"))
            ' The multi-row insert writes B first and then collides with A's existing key, so the
            ' call fails as a whole.
            Assert.ThrowsAny(Of Exception)(Function() EjecutaSqlConTransaccionMySQL(c, New MySqlCommand("INSERT INTO Articulos VALUES ('B','b',1),('A','dup',1)")))
            ' No B row may remain after that failure, which is what the method's own transaction
            ' is expected to give.
            Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM Articulos WHERE Codigo='B'")))
        End Using
    End Sub

    <Fact>
    Public Sub ActualizaRegistroYRegistroInexistente()
        Articulos("'A','Uno',1")
        Using c As MySqlConnection = Conexion()
            ' Field names and values are paired by position: Nombre gets "Nuevo" and Contador gets
            ' 7, in the row matched by the condition.
            ActualizaRegistro(c, "Articulos", "Codigo='A'", {"Nombre", "Contador"}, {"Nuevo", 7})
            Assert.Equal("Nuevo", Nombre("A"))
            Assert.Equal(7, CInt(Valor("SELECT Contador FROM Articulos")))
            ' A condition that matches no row throws with exactly "Registro no encontrado" instead
            ' of quietly updating nothing.
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() ActualizaRegistro(c, "Articulos", "Codigo='Z'", {"Nombre"}, {"x"}))
            Assert.Equal("Registro no encontrado", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub RellenaActualizaYAbre()
        Articulos("'A','Uno',1", "'B','Dos',2")
        Sql("DELETE FROM PedidoLineas")
        ' A closed connection: TSOpenMySQL must leave it open here, and TSCloseMYSQL must leave it
        ' closed at the end.
        Dim c As New MySqlConnection(CadenaConexion)
        TSOpenMySQL(c)
        Assert.Equal(ConnectionState.Open, c.State)
        ' Through the common types, as clCyveZo calls them.
        Dim ad As Common.DbDataAdapter = NuevoAdaptador("SELECT * FROM Articulos WHERE Nombre<>""x"" ORDER BY Codigo", c)
        Dim ds As New DataSet
        ' Filling only the schema gives zero rows but brings the column metadata, such as Codigo's
        ' MaxLength of 20.
        TSFillSchema(ad, ds, SchemaType.Mapped, "Art")
        Assert.Equal(0, ds.Tables("Art").Rows.Count)
        Assert.Equal(20, ds.Tables("Art").Columns("Codigo").MaxLength)
        TSFill(ad, ds, "Art")
        Assert.Equal(2, ds.Tables("Art").Rows.Count)
        ' The second argument names the auto-increment column to read back after inserts;
        ' Articulos has none, so it is empty here, while the PedidoLineas adapter below passes
        ' "Id".
        NuevoCommandBuilder(ad, "")
        ds.Tables("Art").Rows(0)("Nombre") = "Cambiado"
        TSUpdate(ad, ds, "Art")
        Assert.Equal("Cambiado", Nombre("A"))
        ' The MySQL forms and the transactional update.
        Dim am As New MySqlDataAdapter("SELECT * FROM Articulos", c)
        Dim ds2 As New DataSet
        TSFillSchemaMySQL(am, ds2, SchemaType.Mapped, "T")
        TSFillMySQL(am, ds2, "T")
        ' MySqlCommandBuilder attaches itself to the adapter it is given, which is how the delete
        ' and insert below get their commands.
        Dim cb As New MySqlCommandBuilder(am)
        ' Rows.Find works only because the schema fill loaded the table's primary key, so "B" is
        ' looked up by Codigo.
        ds2.Tables("T").Rows.Find("B").Delete()
        TSUpdateConTransaccionMySQL(c, am, ds2, "T")
        ds2.Tables("T").Rows.Add("C", "Tres", 3)
        TSUpdateMySQL(am, ds2, "T")
        ' After B's deletion and C's insertion, the table holds A and C in that order.
        Assert.Equal("A,C", Valor("SELECT GROUP_CONCAT(Codigo ORDER BY Codigo) FROM Articulos"))
        ' A lock fails the first attempt after A's row was written: the retry writes A again.
        Using bloqueo As MySqlConnection = Conexion()
            ' The writing side is c, so its lock wait is cut to one second; writing C then times
            ' out before the lock is released at 1.5 seconds, and a retry is needed.
            Using cmd As New MySqlCommand("SET SESSION innodb_lock_wait_timeout=1", c) : cmd.ExecuteNonQuery() : End Using
            ds2.Tables("T").Rows.Find("A")("Nombre") = "A2"
            ds2.Tables("T").Rows.Find("C")("Nombre") = "C2"
            Dim tx As MySqlTransaction = bloqueo.BeginTransaction()
            ' FOR UPDATE inside bloqueo's open transaction locks row C, so c can write A but
            ' blocks on C.
            Using cmd As New MySqlCommand("SELECT * FROM Articulos WHERE Codigo='C' FOR UPDATE", bloqueo, tx) : cmd.ExecuteScalar() : End Using
            ' This thread releases the lock after 1.5 seconds by rolling back, which leaves C's
            ' row unchanged for the retry.
            Dim suelta As New Threading.Thread(Sub()
                                                   Threading.Thread.Sleep(1500)
                                                   tx.Rollback()
                                               End Sub)
            suelta.Start()
            ' Given its last argument, the call must get through the lock: both A2 and C2 end up
            ' stored, so the A write, undone with the failed attempt, was made again.
            TSUpdateConTransaccionMySQL(c, am, ds2, "T", 10000)
            ' Join keeps the rollback from running after the Using block has disposed bloqueo.
            suelta.Join()
        End Using
        Assert.Equal("A2,C2", Valor("SELECT GROUP_CONCAT(Nombre ORDER BY Codigo) FROM Articulos"))
        ' The auto-increment key comes back into the inserted row.
        Dim al As Common.DbDataAdapter = NuevoAdaptador("SELECT * FROM PedidoLineas", c)
        Dim ds3 As New DataSet
        TSFillSchema(al, ds3, SchemaType.Mapped, "L")
        ' Passing "Id" makes the insert bring the generated key back into the DataRow.
        NuevoCommandBuilder(al, "Id")
        Dim r As DataRow = ds3.Tables("L").NewRow()
        r("Numero") = "N1" : r("Orden") = 1 : r("Articulo") = "X" : r("Cantidad") = 1
        ds3.Tables("L").Rows.Add(r)
        TSUpdate(al, ds3, "L")
        ' The row's Id must equal the highest Id in the table, which is the one just generated.
        Assert.Equal(CInt(Valor("SELECT MAX(Id) FROM PedidoLineas")), CInt(r("Id")))
        TSCloseMYSQL(c)
        Assert.Equal(ConnectionState.Closed, c.State)
        ' An adapter of a type they do not take.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() TSFill(New Odbc.OdbcDataAdapter(), New DataSet, "X"))
        Assert.Equal("Tipo no soportado", ex.Message)
        Assert.ThrowsAny(Of Exception)(Sub() TSUpdate(New Odbc.OdbcDataAdapter(), New DataSet, "X"))
        ex = Assert.ThrowsAny(Of Exception)(Function() NuevoAdaptador("SELECT 1", New Odbc.OdbcConnection()))
        Assert.Equal("Tipo no soportado.", ex.Message)
    End Sub

    <Fact>
    Public Sub ConstruyeComandoInsertaActualizaYElimina()
        Sql("DELETE FROM PedidoLineas", "DELETE FROM Articulos")
        Using c As MySqlConnection = Conexion()
            ' An auto-increment key that comes back into the row.
            Dim ad As Common.DbDataAdapter = NuevoAdaptador("SELECT * FROM PedidoLineas", c)
            Dim ds As New DataSet
            TSFillSchema(ad, ds, SchemaType.Mapped, "PedidoLineas")
            ' With {"Id"} as the key and "Id" as the auto-increment column, the insert leaves Id
            ' out and appends a SELECT of last_insert_id() aliased Id, as the exact text asserted
            ' next shows.
            ConstruyeComando(ad, ds.Tables("PedidoLineas"), "PedidoLineas", {"Id"}, "", c, "Id")
            Assert.Equal("INSERT INTO PedidoLineas (Numero, Orden, Articulo, Cantidad) VALUES (@Numero, @Orden, @Articulo, @Cantidad);SELECT last_insert_id() as Id", ad.InsertCommand.CommandText)
            Dim t As DataTable = ds.Tables("PedidoLineas")
            ' Nothing for Id leaves it for the server to fill; the other values follow the column
            ' order Numero, Orden, Articulo, Cantidad.
            Dim r1 As DataRow = t.Rows.Add(Nothing, "N", 1, "A", 5)
            Dim r2 As DataRow = t.Rows.Add(Nothing, "N", 2, "B", 6)
            TSUpdate(ad, ds, "PedidoLineas")
            ' The generated Id came back into r2, so the same row can be updated and deleted by
            ' its key afterwards.
            Assert.Equal(CInt(Valor("SELECT Id FROM PedidoLineas WHERE Articulo='B'")), CInt(r2("Id")))
            ' One update pass then writes r1's new Cantidad and deletes r2, both located by Id.
            r1("Cantidad") = 50
            r2.Delete()
            TSUpdate(ad, ds, "PedidoLineas")
            ' Only A is left, with Cantidad 50.
            Assert.Equal("A:50", Valor("SELECT GROUP_CONCAT(Articulo, ':', Cantidad) FROM PedidoLineas"))
            ' Two key fields, none of them auto-increment.
            Dim ad2 As Common.DbDataAdapter = NuevoAdaptador("SELECT * FROM Articulos", c)
            Dim ds2 As New DataSet
            TSFillSchema(ad2, ds2, SchemaType.Mapped, "Articulos")
            ' Codigo and Nombre together form the key and no column is auto-increment, so the
            ' update and delete of K must match on both fields.
            ConstruyeComando(ad2, ds2.Tables("Articulos"), "Articulos", {"Codigo", "Nombre"}, "", c, "")
            ds2.Tables("Articulos").Rows.Add("K", "Ka", 1)
            TSUpdate(ad2, ds2, "Articulos")
            ' Rows(0) is K, the only row, because the schema fill loaded no data.
            ds2.Tables("Articulos").Rows(0)("Contador") = 9
            TSUpdate(ad2, ds2, "Articulos")
            Assert.Equal(9, CInt(Valor("SELECT Contador FROM Articulos WHERE Codigo='K'")))
            ds2.Tables("Articulos").Rows(0).Delete()
            TSUpdate(ad2, ds2, "Articulos")
            Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM Articulos")))
        End Using
        ' GetMySQLType maps String to VarChar and Date to Datetime.
        Assert.Equal(MySqlDbType.VarChar, GetMySQLType(GetType(String)))
        Assert.Equal(MySqlDbType.Datetime, GetMySQLType(GetType(Date)))
        ' Default values: an empty string for String, False for Boolean, and Nothing for Guid.
        Assert.Equal("", GetmysqlTypeDefaultValue(GetType(String)))
        Assert.Equal(False, GetmysqlTypeDefaultValue(GetType(Boolean)))
        Assert.Null(GetmysqlTypeDefaultValue(GetType(Guid)))
    End Sub

    <Fact>
    Public Sub InicializaMenusDeniegaPorUsuarioYGrupo()
        ' The asserts below show that a third column of 1 leaves the command disabled and a fourth
        ' column of 1 hides it; only rows for the given user (ana) and group (ventas) apply, so
        ' luis's and admin's rows change nothing.
        Sql("DELETE FROM ExcUsu", "DELETE FROM ExcGru",
            "INSERT INTO ExcUsu VALUES ('ana','mnuBorrar',1,0),('luis','mnuVer',0,1)",
            "INSERT INTO ExcGru VALUES ('ventas','mnuVer',0,1),('admin','mnuBorrar',1,1)")
        Dim menu As New C1.Win.C1Command.C1CommandHolder
        For Each n As String In {"mnuBorrar", "mnuVer", "mnuOtro"}
            menu.Commands.Add(New C1.Win.C1Command.C1Command With {.Name = n})
        Next
        Using c As MySqlConnection = Conexion()
            InicializaMenus(menu, c, "ana", "ventas")
        End Using
        ' Renders each command's state as "Enabled/Visible" so one string comparison checks both.
        Dim estado = Function(i As Integer) menu.Commands(i).Enabled & "/" & menu.Commands(i).Visible
        Assert.Equal("False/True", estado(0))
        Assert.Equal("True/False", estado(1))
        ' mnuOtro has no exception row for ana or for ventas, so it stays enabled and visible.
        Assert.Equal("True/True", estado(2))
        ' A user code with a quote is a value like any other.
        Sql("INSERT INTO ExcUsu VALUES ('o''neil','mnuOtro',1,0)")
        Using c As MySqlConnection = Conexion()
            ' The quote in o'neil must not break the lookup; mnuOtro now comes out disabled.
            InicializaMenus(menu, c, "o'neil", "ventas")
        End Using
        Assert.Equal("False/True", estado(2))
    End Sub

End Class
