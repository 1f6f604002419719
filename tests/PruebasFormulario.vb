''' <summary>
''' What Form1 does, through the form as the program builds it, against the stand-ins that
''' stubs/iniciar.sh starts.
''' </summary>
Public Class PruebasFormulario
    Implements IDisposable

    Private ReadOnly lFormularios As New List(Of Form1)

    Public Sub New()
        ' As the program's start does (My.MyApplication), before any form exists: under Mono the
        ' service client's reply would otherwise wait for the form's thread, blocked in the call.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Reiniciar()
        Sql("INSERT INTO TABSU (KOSU, URBANIZ) VALUES ('001', '100'), ('002', '200')")
        Sql("INSERT INTO TABCODAL (KOPRAL, KOPR, KOEN) VALUES ('P1', 'RND-1', '7654321'), ('P1', 'RND-OTRO', '999')")
    End Sub

    Private Function Abrir() As Form1
        ' Mono places each form after a process's first at the next cascade position once Load has
        ' run; the program has a single form, so here each one keeps the position Load gives it.
        Dim f As New Form1 With {.StartPosition = FormStartPosition.Manual}
        ' The form goes into the list before Show, so a form whose Show throws is still disposed
        ' at the end.
        lFormularios.Add(f)
        f.Show()
        Return f
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit builds a new instance for each test and calls Dispose after it, so each test's
        ' forms are released before the next test starts.
        lFormularios.ForEach(Sub(f) f.Dispose())
    End Sub

    <Fact>
    Public Sub Inicio_CargaTABSUyTABCODALyCreaLaCarpeta()
        ' Showing the form runs Load, which fills both tables and creates the save folder that the
        ' asserts check.
        Dim f As Form1 = Abrir()
        Assert.Equal(2, CType(Campo(f, "oSucursales"), clsTablaTABSU).Datos.Rows.Count)
        Assert.Equal(2, CType(Campo(f, "oCodAlt"), clsTablaTABCODAL).Datos.Rows.Count)
        Assert.True(Directory.Exists(sGuardado))
        ' With no saved start-automatically setting, the timer stays off after Load.
        Assert.False(Reloj(f).Enabled)
    End Sub

    <Fact>
    Public Sub Cargar_GuardaLaOrdenNuevaYNoTocaLaExistenteNiConfirma()
        Pendiente("1.xml", Orden("1001"))
        Dim f As Form1 = Abrir()
        ' Button1 runs a single load of the pending orders, and the text box shows the XML that
        ' came back.
        Clic(f, "Button1")
        Assert.Contains("<NroOrdenCompra>1001</NroOrdenCompra>", f.Controls("TextBox1").Text)
        Assert.True(File.Exists(Path.Combine(sGuardado, "OC_1001.xml")))
        ' 1190.5 is the total that Orden gives when none is passed, as the file-load test also
        ' reads.
        Assert.Equal(1190.5, Sql("SELECT Total FROM MAEEOC WHERE NroOrdenCompra = 1001"))
        ' The stored total is changed so the second click can show whether an existing order is
        ' overwritten.
        Sql("UPDATE MAEEOC SET Total = 1 WHERE NroOrdenCompra = 1001")
        Clic(f, "Button1")
        Assert.Equal(1.0, Sql("SELECT Total FROM MAEEOC WHERE NroOrdenCompra = 1001"))
        ' The pending file is still in place after both clicks, so loading by button confirms
        ' nothing.
        Assert.True(File.Exists(Path.Combine(sOrdenes, "1.xml")))
    End Sub

    <Fact>
    Public Sub Automatico_GuardaLaNuevaActualizaLaConocidaYConfirmaAmbas()
        ' Order 1002 already has a row, so it goes down the update path and not the insert path.
        Sql("INSERT INTO MAEEOC (NroOrdenCompra, Total, XML) VALUES (1002, 1, '')")
        Pendiente("1.xml", Orden("1001"))
        Pendiente("2.xml", Orden("1002"))
        Dim f As Form1 = Abrir()
        Clic(f, "BtnAutomatico")
        Assert.True(Reloj(f).Enabled)
        Assert.True(f.Controls("BtnDetener").Visible)
        Assert.False(f.Controls("Button1").Enabled)

        ' In this test the first tick handles 1.xml and the second handles 2.xml.
        Tic(f)
        ' Branch code 001 comes from the first TABSU row, so the order's branch was translated on
        ' insert.
        Assert.Equal("001", Sql("SELECT Sucursal FROM MAEEOC WHERE NroOrdenCompra = 1001"))
        Assert.True(File.Exists(Path.Combine(sGuardado, "OC_1001.xml")))
        ' A confirmed order's file is moved into descargadas.
        Assert.True(File.Exists(Path.Combine(sOrdenes, "descargadas", "1.xml")))
        Tic(f)
        Assert.Equal(1190.5, Sql("SELECT Total FROM MAEEOC WHERE NroOrdenCompra = 1002"))
        ' Updating an order that is already known writes no copy into the save folder.
        Assert.False(File.Exists(Path.Combine(sGuardado, "OC_1002.xml")))
        Assert.True(File.Exists(Path.Combine(sOrdenes, "descargadas", "2.xml")))
        ' With nothing pending the tick changes nothing.
        f.Controls("TextBox1").Text = ""
        Tic(f)
        Assert.Equal("", f.Controls("TextBox1").Text)
        ' The row count is still two, so the empty tick neither inserted nor duplicated a row.
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM MAEEOC"))
    End Sub

    <Fact>
    Public Sub Automatico_NoHaceNadaSiFallaLaLlamadaNiGuardaOrdenesSinNumeroOFueraDeLaCarpeta()
        ' A file that is not XML makes the service answer with a fault.
        File.WriteAllText(Path.Combine(sOrdenes, "0.xml"), "no es xml")
        Dim f As Form1 = Abrir()
        Clic(f, "BtnAutomatico")
        ' The failed call leaves the text box empty and stores nothing.
        Tic(f)
        Assert.Equal("", f.Controls("TextBox1").Text)
        File.Delete(Path.Combine(sOrdenes, "0.xml"))
        Dim xSinNumero As XElement = Orden("1001")
        xSinNumero.Element("NroOrdenCompra").Remove()
        Pendiente("1.xml", xSinNumero)
        ' An order with no number is neither saved nor confirmed, so its file stays pending.
        Tic(f)
        Assert.True(File.Exists(Path.Combine(sOrdenes, "1.xml")))
        File.Delete(Path.Combine(sOrdenes, "1.xml"))
        Pendiente("2.xml", Orden("a/../../1003"))
        Tic(f)
        Assert.True(File.Exists(Path.Combine(sOrdenes, "2.xml")))
        Assert.Empty(Directory.GetFiles(sGuardado))
        ' If the number were used as given, sGuardado/OC_a/../../1003.xml would resolve to
        ' 1003.xml in the parent folder; no file by that name may appear there.
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(sGuardado), "1003.xml"))
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM MAEEOC"))
    End Sub

    <Fact>
    Public Sub Automatico_SiFallaLaConfirmacionLaOrdenGuardadaQuedaPendiente()
        ' A file where the service keeps the confirmed orders makes it answer the confirmation with a fault.
        File.WriteAllText(Path.Combine(sOrdenes, "descargadas"), "")
        Pendiente("1.xml", Orden("1001"))
        Dim f As Form1 = Abrir()
        Clic(f, "BtnAutomatico")
        Tic(f)
        ' The order is stored even though the confirmation failed.
        Assert.Equal(1190.5, Sql("SELECT Total FROM MAEEOC WHERE NroOrdenCompra = 1001"))
        ' When the confirmation fails, the file is not moved and stays with the pending orders.
        Assert.True(File.Exists(Path.Combine(sOrdenes, "1.xml")))
    End Sub

    <Fact>
    Public Sub Parar_ApagaElRelojYDevuelveLosBotones()
        Dim f As Form1 = Abrir()
        Clic(f, "BtnAutomatico")
        ' Stopping turns the timer off, hides BtnDetener and enables Button1 again.
        Clic(f, "BtnDetener")
        Assert.False(Reloj(f).Enabled)
        Assert.False(f.Controls("BtnDetener").Visible)
        Assert.True(f.Controls("Button1").Enabled)
    End Sub

    <Fact>
    Public Sub CargarDesdeArchivo_InsertaYDespuesActualizaSinCopiaNiConfirmacion()
        Dim sArchivo As String = Path.Combine(Path.GetTempPath(), "descaroc_prueba.xml")
        Orden("1001").Save(sArchivo)
        Dim f As Form1 = Abrir()
        Llamar(f, "CargaDeArchivo", sArchivo)
        ' Sucursal 001 and IdSucursalCliente 100 match the first TABSU row, CodigoProveedor
        ' 7654321 matches the TABCODAL KOEN, and RutProveedor is that number padded to eight
        ' digits with a suffix.
        Assert.Equal("001|100|07654321-K|7654321|30-60|1190.5",
                     Sql("SELECT CONCAT_WS('|', Sucursal, IdSucursalCliente, RutProveedor, CodigoProveedor, CondicionPago, Total) FROM MAEEOC WHERE NroOrdenCompra = 1001"))
        ' Loading a file with the same number and a new total must update the existing row, so the
        ' count stays at one.
        Orden("1001", dTotal:=2000).Save(sArchivo)
        Llamar(f, "CargaDeArchivo", sArchivo)
        Assert.Equal(2000.0, Sql("SELECT Total FROM MAEEOC WHERE NroOrdenCompra = 1001"))
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM MAEEOC"))
        ' Loading from a file writes no copy into the save folder.
        Assert.Empty(Directory.GetFiles(sGuardado))
    End Sub

    <Fact>
    Public Sub CargaOrdenCompra_TraduceSucursalProveedorYProductos()
        Dim f As Form1 = Abrir()
        Dim xOrden As XElement = Orden("1001")
        ' This product code has no TABCODAL row, so its CodigoRandom must come out empty.
        xOrden.Element("Detalle").Add(<Producto><CodigoProducto>SIN-MAPA</CodigoProducto></Producto>)
        Dim oOrden As clsOrdenDeCompra = Llamar(f, "CargaOrdenCompra", xOrden)
        Assert.Equal("001", oOrden.Sucursal.Codigo)
        Assert.Equal("7654321", oOrden.Proveedor.Codigo)
        Assert.Equal("30-60", oOrden.CondicionPago)
        Assert.Equal({"RND-1", ""}, oOrden.Productos.Select(Function(p) p.CodigoRandom))
        ' A branch missing from TABSU gets no code, not the one found before.
        oOrden = Llamar(f, "CargaOrdenCompra", Orden("1002", sSucursal:="999"))
        Assert.Equal("", oOrden.Sucursal.Codigo)
    End Sub

    <Fact>
    Public Sub IniciarAutomaticamente_SeGuardaYElProximoInicioArrancaEnAutomatico()
        Dim f As Form1 = Abrir()
        CType(f.Controls("CBIniciarAutomaticamete"), CheckBox).Checked = True
        ' Reload reads the settings back from storage, which proves that checking the box saved
        ' the setting right away.
        Ajustes.Reload()
        Assert.Equal(True, Ajustes("IniciarAutomatico"))
        ' A second form opened afterwards reads the saved setting in Load and starts in automatic
        ' mode.
        Dim g As Form1 = Abrir()
        Assert.True(CType(g.Controls("CBIniciarAutomaticamete"), CheckBox).Checked)
        Assert.True(Reloj(g).Enabled)
        Assert.False(g.Controls("Button1").Enabled)
    End Sub

    <Fact>
    Public Sub PosicionYTamanio_SeGuardanYSeRestauranAlProximoInicio()
        Dim f As Form1 = Abrir()
        f.Location = New Drawing.Point(40, 50)
        f.Size = New Drawing.Size(600, 400)
        ' The end of a resize saves the location as "x,y" and the size as "width,height".
        Llamar(f, "OnResizeEnd", EventArgs.Empty)
        Ajustes.Reload()
        Assert.Equal("40,50", Ajustes("Position"))
        Assert.Equal("600,400", Ajustes("Size"))
        ' A new form takes the saved bounds exactly, because Abrir sets a manual start position.
        Assert.Equal(New Drawing.Rectangle(40, 50, 600, 400), Abrir().Bounds)
    End Sub

    <Fact>
    Public Sub PosicionYTamanio_SinAjustesGuardadosElSegundoInicioTomaLosDeFabrica()
        ' The file where Mono's settings provider keeps this host's user settings.
        File.Delete(Type.GetType("System.Configuration.CustomizableFileSettingsProvider, System").GetProperty("UserLocalFullPath", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
        Ajustes.Reload()
        ' Only Position is assigned and saved; the other settings still hold their defaults.
        Llamar(Abrir(), "OnMove", EventArgs.Empty)
        Ajustes.Reload()
        ' 542 by 314 is the default Size, and the second form keeps it because only Position was
        ' saved.
        Assert.Equal(New Drawing.Size(542, 314), Abrir().Size)
    End Sub
End Class
