''' <summary>
''' The record-set calls of the table classes, against the database behind the SQL Server
''' stand-in.
''' </summary>
Public Class PruebasTablas

    Public Sub New()
        ' Each test starts from the tables as Reiniciar leaves them and adds its own rows.
        Reiniciar()
    End Sub

    <Fact>
    Public Sub TABCODAL_AgregaBuscaMueveGuardaYElimina()
        Dim t As New clsTablaTABCODAL
        t.ConnectionString = sConexion
        ' Datos has to be loaded before the first add, because Agregar and Count work on the rows
        ' held in memory.
        t.RecargaDatosTabla()
        t.NuevoRegistro()
        t.KOPRAL = "A1" : t.KOPR = "R1" : t.KOEN = "1" : t.CONMULTI = True : t.MULTIPLO = 2.5
        ' Into an empty Datos the row comes back from the table, loaded by MoveFirst.
        Assert.Equal(1, t.Agregar())
        Assert.Equal("R1", t.KOPR)
        t.NuevoRegistro()
        t.KOPRAL = "A2" : t.KOPR = "R2" : t.KOEN = "1"
        ' Each successful add returns the one row it affected, and Count then counts both rows
        ' held in Datos.
        Assert.Equal(1, t.Agregar())
        Assert.Equal(2, t.Count)

        ' Buscar searches KOPRAL when no column is named and returns 1 when it finds a row; the
        ' last line of this test searches KOPR instead.
        Assert.Equal(1, t.Buscar("A1"))
        Assert.True(t.CONMULTI)
        Assert.Equal(2.5, t.MULTIPLO)
        t.MoveLast()
        t.MoveNext()
        ' Moving past the last row sets EOF, and the fields still show the last row, A2.
        Assert.True(t.EOF)
        Assert.Equal("A2", t.KOPRAL)
        t.MoveFirst()
        t.MovePrevious()
        ' Moving before the first row sets BOF, and the fields still show A1.
        Assert.True(t.BOF)
        Assert.Equal("A1", t.KOPRAL)
        ' Indice counts from zero, so 1 selects the second row.
        t.Indice = 1
        Assert.Equal("A2", t.KOPRAL)

        t.KOPR = "R2b"
        ' Guardar writes the edited field of the current row to the database and returns the
        ' number of rows affected.
        Assert.Equal(1, t.Guardar())
        Assert.Equal("R2b", Sql("SELECT KOPR FROM TABCODAL WHERE KOPRAL = 'A2'"))
        ' Eliminar removes the current row from the database and from Datos, leaving A1 as the
        ' only row.
        Assert.Equal(1, t.Eliminar())
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM TABCODAL"))
        Assert.Equal(1, t.Count)
        Assert.Equal(1, t.Buscar("R1", "KOPR"))
    End Sub

    <Fact>
    Public Sub TABCODAL_EjecutaQryInsertaActualizaSeleccionaYBorra()
        Dim t As New clsTablaTABCODAL
        t.ConnectionString = sConexion
        ' An INSERT or UPDATE returns the number of rows it affected.
        Assert.Equal(1, t.EjecutaQry("INSERT INTO TABCODAL (KOPRAL, KOPR, KOEN) VALUES ('B1', 'X', '2')"))
        Assert.Equal(1, t.EjecutaQry("UPDATE TABCODAL SET KOPR = 'Y' WHERE KOPRAL = 'B1'"))
        t.Parametros.Add(New SqlParameter("@KOPRAL", "B1"))
        ' A SELECT returns the number of rows it loaded, and those rows become Datos, so MoveFirst
        ' then reads KOPR as Y.
        Assert.Equal(1, t.EjecutaQry("SELECT KOPRAL, KOPR FROM TABCODAL WHERE KOPRAL = @KOPRAL"))
        ' The same parameters serve the next call too.
        Assert.Equal(1, t.EjecutaQry("SELECT KOPRAL, KOPR FROM TABCODAL WHERE KOPRAL = @KOPRAL"))
        t.MoveFirst()
        Assert.Equal("Y", t.KOPR)
        ' The parameters are cleared because the DELETE uses none.
        t.Parametros.Clear()
        Assert.Equal(1, t.EjecutaQry("DELETE FROM TABCODAL WHERE KOPRAL = 'B1'"))
        ' Only the first six characters choose the branch: text with a leading space runs nothing.
        Assert.Equal(0, t.EjecutaQry(" SELECT 1"))
    End Sub

    <Fact>
    Public Sub MAEEOC_AgregaBuscaGuardaCancelaYElimina()
        Dim t As New clsTablaMAEEOC
        t.ConnectionString = sConexion
        t.RecargaDatosTabla()
        t.NuevoRegistro()
        ' The XML is given with single-quoted attributes.
        t.NroOrdenCompra = 7 : t.FechaIngreso = #12/1/2026# : t.Neto = 10.5 : t.RazonSocial = "R" : t.XML = "<a b='1'/>"
        Assert.Equal(1, t.Agregar())
        ' The stored XML comes back with double quotes, so the text is not written exactly as
        ' given.
        Assert.Equal("<a b=""1""/>", Sql("SELECT XML FROM MAEEOC WHERE NroOrdenCompra = 7"))
        ' The date is stored and read back unchanged.
        Assert.Equal(#12/1/2026#, Sql("SELECT FechaIngreso FROM MAEEOC WHERE NroOrdenCompra = 7"))
        t.NuevoRegistro()
        t.NroOrdenCompra = 8 : t.FechaIngreso = #12/2/2026# : t.RazonSocial = "S" : t.XML = ""
        Assert.Equal(1, t.Agregar())
        Assert.Equal(2, t.Count)

        ' Buscar takes the order number as text.
        Assert.Equal(1, t.Buscar("7"))
        Assert.Equal(10.5, t.Neto)
        t.Total = 99
        Assert.Equal(1, t.Guardar())
        Assert.Equal(99.0, Sql("SELECT Total FROM MAEEOC WHERE NroOrdenCompra = 7"))
        ' Cancelar drops the edit and keeps the rows.
        t.Total = 5
        ' Cancelar discards the unsaved total of 5 and brings back the saved 99 without reloading
        ' the rows.
        t.Cancelar()
        Assert.Equal(99.0, t.Total)
        Assert.Equal(2, t.Count)

        ' Datos is reloaded so the rows in memory match the database before 8 is searched for.
        t.RecargaDatosTabla()
        Assert.Equal(1, t.Buscar("8"))
        Assert.Equal(1, t.Eliminar())
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM MAEEOC"))
        ' CuentaRegistros fills CantidadRegistros with the one row left.
        t.CuentaRegistros()
        Assert.Equal(1, t.CantidadRegistros)
        ' An index with no row leaves the fields blank.
        t.Indice = t.CantidadRegistros
        Assert.Equal(0, t.NroOrdenCompra)
    End Sub

    <Fact>
    Public Sub TABCODAL_SiLaSentenciaFallaOLaFilaNoEstaCargadaDatosQuedaComoEstaba()
        Sql("INSERT INTO TABCODAL (KOPRAL, KOPR, KOEN) VALUES ('A1', 'R1', '1'), ('A2', 'R2', '1')")
        Dim t As New clsTablaTABCODAL
        t.ConnectionString = sConexion
        t.RecargaDatosTabla()
        t.NuevoRegistro()
        ' A1 already exists, so the INSERT breaks the key: Agregar returns 0, shows one message
        ' and keeps two rows in Datos.
        t.KOPRAL = "A1" : t.KOEN = "1"
        Assert.Single(Mensajes(Sub() Assert.Equal(0, t.Agregar())))
        Assert.Equal(2, t.Count)
        ' Cancelar drops the new record and returns to the loaded row A1.
        t.Cancelar()
        Assert.Equal("R1", t.KOPR)
        Assert.Equal(2, t.Count)
        ' A2 takes A1's key: the UPDATE fails, and neither row changes, here or in the database.
        t.Indice = 1
        t.KOPRAL = "A1"
        Assert.Single(Mensajes(Sub() Assert.Equal(0, t.Guardar())))
        Assert.Equal("R1", Sql("SELECT KOPR FROM TABCODAL WHERE KOPRAL = 'A1'"))
        ' A2 can still be found by its old key, so Datos was not changed by the failed save.
        Assert.Equal(1, t.Buscar("A2"))
        ' A row that the database has and Datos does not.
        Sql("INSERT INTO TABCODAL (KOPRAL, KOPR, KOEN) VALUES ('A3', 'R3', '1')")
        t.NuevoRegistro()
        t.KOPRAL = "A3" : t.KOPR = "R3b" : t.KOEN = "1"
        ' Saving a row that is not in Datos still updates it in the database by key and returns 1.
        Assert.Equal(1, t.Guardar())
        Assert.Equal("R3b", Sql("SELECT KOPR FROM TABCODAL WHERE KOPRAL = 'A3'"))
        Assert.Equal(1, t.Eliminar())
        ' After the delete the connection is closed again, and Datos still holds only the two rows
        ' it loaded.
        Assert.Equal(System.Data.ConnectionState.Closed, t.oCon.State)
        Assert.Equal(2, t.Count)
    End Sub

    <Fact>
    Public Sub MAEEOC_SiLaSentenciaFallaOLaFilaNoEstaCargadaDatosQuedaComoEstaba()
        Sql("INSERT INTO MAEEOC (NroOrdenCompra, Total, XML) VALUES (7, 1, ''), (8, 2, '')")
        Dim t As New clsTablaMAEEOC
        t.ConnectionString = sConexion
        t.RecargaDatosTabla()
        t.NuevoRegistro()
        t.NroOrdenCompra = 7 : t.FechaIngreso = #12/1/2026# : t.RazonSocial = "" : t.XML = ""
        Assert.Single(Mensajes(Sub() Assert.Equal(0, t.Agregar())))
        Assert.Equal(2, t.Count)
        ' 8 takes 7's number: the UPDATE fails, and neither row changes.
        t.Buscar("8")
        ' Changing 8's number to 7, which already exists, makes the UPDATE fail.
        t.NroOrdenCompra = 7
        Assert.Single(Mensajes(Sub() Assert.Equal(0, t.Guardar())))
        Assert.Equal(1.0, Sql("SELECT Total FROM MAEEOC WHERE NroOrdenCompra = 7"))
        Assert.Equal(1, t.Buscar("8"))
        t.NroOrdenCompra = 9
        ' There is no row with number 9, so Eliminar returns 0, the connection is closed
        ' afterwards and the count in Datos does not change.
        Assert.Equal(0, t.Eliminar())
        Assert.Equal(System.Data.ConnectionState.Closed, t.oCon.State)
        Assert.Equal(2, t.Count)
        t.Parametros.Add(New SqlParameter("@n", 7))
        ' The same parameter serves both calls, and each call loads the one matching row.
        Assert.Equal(1, t.EjecutaQry("SELECT * FROM MAEEOC WHERE NroOrdenCompra = @n"))
        Assert.Equal(1, t.EjecutaQry("SELECT * FROM MAEEOC WHERE NroOrdenCompra = @n"))
    End Sub

    <Fact>
    Public Sub DireccionDatos_DaUnaCadenaQueSqlConnectionAcepta()
        Dim t As New clsTablaMAEEOC
        ' The address becomes the Data Source of the connection's connection string, with nothing
        ' else added.
        t.DireccionDatos = "tcp:127.0.0.1,1433"
        Assert.Equal("Data Source=tcp:127.0.0.1,1433", t.oCon.ConnectionString)
        Dim c As New clsTablaTABCODAL
        c.DireccionDatos = "tcp:127.0.0.1,1433"
        Assert.Equal("Data Source=tcp:127.0.0.1,1433", c.oCon.ConnectionString)
    End Sub

    <Fact>
    Public Sub EjecutaQry_MuestraElErrorDelServidorYDevuelveCero()
        Dim t As New clsTablaMAEEOC
        t.ConnectionString = sConexion
        Dim lMensajes As List(Of String) = Mensajes(Sub() Assert.Equal(0, t.EjecutaQry("UPDATE NOEXISTE SET a = 1")))
        ' The error text from the server names the missing table, it is shown as exactly one
        ' message, and the call returns 0.
        Assert.Contains("NOEXISTE", Assert.Single(lMensajes))
    End Sub
End Class
