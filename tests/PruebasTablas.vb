''' <summary>
''' The record-set calls of the table classes, against the database behind the SQL Server
''' stand-in.
''' </summary>
Public Class PruebasTablas

    Public Sub New()
        Reiniciar()
    End Sub

    <Fact>
    Public Sub TABCODAL_AgregaBuscaMueveGuardaYElimina()
        Dim t As New clsTablaTABCODAL
        t.ConnectionString = sConexion
        t.RecargaDatosTabla()
        t.NuevoRegistro()
        t.KOPRAL = "A1" : t.KOPR = "R1" : t.KOEN = "1" : t.CONMULTI = True : t.MULTIPLO = 2.5
        ' Into an empty Datos the row comes back from the table, loaded by MoveFirst.
        Assert.Equal(1, t.Agregar())
        Assert.Equal("R1", t.KOPR)
        t.NuevoRegistro()
        t.KOPRAL = "A2" : t.KOPR = "R2" : t.KOEN = "1"
        Assert.Equal(1, t.Agregar())
        Assert.Equal(2, t.Count)

        Assert.Equal(1, t.Buscar("A1"))
        Assert.True(t.CONMULTI)
        Assert.Equal(2.5, t.MULTIPLO)
        t.MoveLast()
        t.MoveNext()
        Assert.True(t.EOF)
        Assert.Equal("A2", t.KOPRAL)
        t.MoveFirst()
        t.MovePrevious()
        Assert.True(t.BOF)
        Assert.Equal("A1", t.KOPRAL)
        t.Indice = 1
        Assert.Equal("A2", t.KOPRAL)

        t.KOPR = "R2b"
        Assert.Equal(1, t.Guardar())
        Assert.Equal("R2b", Sql("SELECT KOPR FROM TABCODAL WHERE KOPRAL = 'A2'"))
        Assert.Equal(1, t.Eliminar())
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM TABCODAL"))
        Assert.Equal(1, t.Count)
        Assert.Equal(1, t.Buscar("R1", "KOPR"))
    End Sub

    <Fact>
    Public Sub TABCODAL_EjecutaQryInsertaActualizaSeleccionaYBorra()
        Dim t As New clsTablaTABCODAL
        t.ConnectionString = sConexion
        Assert.Equal(1, t.EjecutaQry("INSERT INTO TABCODAL (KOPRAL, KOPR, KOEN) VALUES ('B1', 'X', '2')"))
        Assert.Equal(1, t.EjecutaQry("UPDATE TABCODAL SET KOPR = 'Y' WHERE KOPRAL = 'B1'"))
        t.Parametros.Add(New SqlParameter("@KOPRAL", "B1"))
        Assert.Equal(1, t.EjecutaQry("SELECT KOPRAL, KOPR FROM TABCODAL WHERE KOPRAL = @KOPRAL"))
        t.MoveFirst()
        Assert.Equal("Y", t.KOPR)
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
        t.NroOrdenCompra = 7 : t.FechaIngreso = #12/1/2026# : t.Neto = 10.5 : t.RazonSocial = "R" : t.XML = "<a b='1'/>"
        Assert.Equal(1, t.Agregar())
        Assert.Equal("<a b=""1""/>", Sql("SELECT XML FROM MAEEOC WHERE NroOrdenCompra = 7"))
        Assert.Equal(#12/1/2026#, Sql("SELECT FechaIngreso FROM MAEEOC WHERE NroOrdenCompra = 7"))
        t.NuevoRegistro()
        t.NroOrdenCompra = 8 : t.FechaIngreso = #12/2/2026# : t.RazonSocial = "S" : t.XML = ""
        Assert.Equal(1, t.Agregar())
        Assert.Equal(2, t.Count)

        Assert.Equal(1, t.Buscar("7"))
        Assert.Equal(10.5, t.Neto)
        t.Total = 99
        Assert.Equal(1, t.Guardar())
        Assert.Equal(99.0, Sql("SELECT Total FROM MAEEOC WHERE NroOrdenCompra = 7"))
        t.Cancelar()
        Assert.Equal(0, t.Count)

        t.RecargaDatosTabla()
        Assert.Equal(1, t.Buscar("8"))
        Assert.Equal(1, t.Eliminar())
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM MAEEOC"))
        t.CuentaRegistros()
        Assert.Equal(1, t.CantidadRegistros)
    End Sub

    <Fact>
    Public Sub EjecutaQry_MuestraElErrorDelServidorYDevuelveCero()
        Dim t As New clsTablaMAEEOC
        t.ConnectionString = sConexion
        Dim lMensajes As List(Of String) = Mensajes(Sub() Assert.Equal(0, t.EjecutaQry("UPDATE NOEXISTE SET a = 1")))
        Assert.Contains("NOEXISTE", Assert.Single(lMensajes))
    End Sub
End Class
