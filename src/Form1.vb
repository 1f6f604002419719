''' <summary>
''' Downloads purchase orders from a SOAP service, on a button press or on each timer tick, parses
''' each order's XML into a clsOrdenDeCompra and stores its header in MAEEOC. Orders can also be
''' imported from XML files on disk. CargaOrdenCompra is the shared parser for all three paths. It
''' resolves branch and product codes through oSucursales and oCodAlt, which Form1_Load fills, so
''' Load must run before any download or import. Window position, size and the autostart flag are
''' kept in My.Settings and restored at load.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Filled by Form1_Load and read by CargaOrdenCompra to turn the client's branch id into the
    ''' KOSU code.
    ''' </summary>
    Private oSucursales As clsTablaTABSU
    ''' <summary>
    ''' Filled by Form1_Load; its Datos table is filtered in CargaOrdenCompra to map a supplier's
    ''' product code to a KOPR code.
    ''' </summary>
    Private oCodAlt As clsTablaTABCODAL


    ''' <summary>
    ''' Manual download of one order. It saves the XML file before checking the database, so the
    ''' file is rewritten even for an order already stored. It only ever adds new MAEEOC rows, never
    ''' updates existing ones, and it sends no confirmation to the service.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim XmlOrden As XElement
        Dim iContador As Integer
        Dim oOrden As clsOrdenDeCompra
        Dim oTabla As clsTablaMAEEOC
        oTabla = New clsTablaMAEEOC
        oTabla.ConnectionString = sConexion
        With oTabla


            ' A new client is created for each call and is closed before any parsing starts.
            Dim orden As New ServicioOC.DescargaOCAsociadosSoapClient
            orden.Open()
            Try
                XmlOrden = orden.obtenerOrdenCompra("OC7436", 1, 78222260)
            Catch ex As Exception
                MsgBox(ex.Message)
                ' A faulted client can only be aborted; Close then does nothing.
                orden.Abort()
            End Try
            orden.Close()
            ' When the call failed, XmlOrden keeps its default of Nothing, so the handler ends
            ' here after the message box.
            If IsNothing(XmlOrden) Then Exit Sub
            TextBox1.Text = XmlOrden.ToString
            oOrden = CargaOrdenCompra(XmlOrden)
            ' CargaOrdenCompra returns an order whose NOrden is Nothing when the XML has no
            ' NroOrdenCompra element.
            If IsNothing(oOrden.NOrden) Then Exit Sub
            Dim sPath As String
            sPath = RutaEnGuardado("OC_" & oOrden.NOrden & ".xml")
            ' RutaEnGuardado returns Nothing when the name would resolve outside the save folder;
            ' in that case nothing is written or stored.
            If IsNothing(sPath) Then Exit Sub
            System.IO.File.WriteAllText(sPath, XmlOrden.ToString)
            '' buscar OC descargada
            iContador = .EjecutaQry("SELECT NroOrdenCompra from MAEEOC WHERE NroOrdenCompra = '" & Replace(oOrden.NOrden, "'", "''") & "'")
            If iContador = 0 Then
                .NroOrdenCompra = oOrden.NOrden
                .FechaIngreso = oOrden.FechaIngreso
                .Iva = oOrden.Iva
                .Neto = oOrden.Neto
                .NombreFantasia = oOrden.Proveedor.NombreFantasia
                .RazonSocial = oOrden.Proveedor.RazonSocial
                .RutProveedor = oOrden.Proveedor.RutProveedor
                .CodigoProveedor = oOrden.Proveedor.Codigo
                .IdSucursalCliente = oOrden.Sucursal.IdSucursalCliente
                .Sucursal = oOrden.Sucursal.Codigo
                .Total = oOrden.Total
                .XML = XmlOrden.ToString
                'buscar Condicion de pago CondicionPago
                Dim q = XmlOrden.Elements("CondicionPago").ToList
                Dim q2 = q.Elements("Plazo").ToList
                Dim cCondPago As String = ""
                Dim sSeparador As String = ""
                For Each elemento As XElement In q2
                    cCondPago = cCondPago & sSeparador & elemento.Value
                    sSeparador = "-"
                Next
                .CondicionPago = cCondPago
                .Agregar()
            End If


        End With
    End Sub

    ''' <summary>
    ''' Builds the full path for a file inside sGuardado, falling back to the current directory when
    ''' sGuardado is empty. Example: an order number of "\..\..\x" gives "OC_\..\..\x.xml", which
    ''' normalizes to a path above the base, so the result is Nothing.
    ''' </summary>
    Private Function RutaEnGuardado(sNombre As String) As String
        Dim sBase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(sGuardado), ".", sGuardado))
        Dim sRuta As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(sBase, sNombre))
        ' Without the trailing separator, a base such as C:\data would also accept
        ' C:\data2\file.xml by prefix.
        If Not sBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then
            sBase = sBase & System.IO.Path.DirectorySeparatorChar
        End If
        ' The comparison ignores case, matching how Windows treats paths.
        If Not sRuta.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return sRuta
    End Function

    Private Function CargaOrdenCompra(sOrden As String) As clsOrdenDeCompra
        Dim oOrden As clsOrdenDeCompra

        oOrden = New clsOrdenDeCompra


        Return oOrden
    End Function
    ''' <summary>
    ''' Parses the order's root element in three stages: the header and payment terms, then the
    ''' branch and supplier, then one clsProducto per Producto line. The VB Value extension on
    ''' Elements returns the first match's text, or Nothing when the element is missing.
    ''' </summary>
    Private Function CargaOrdenCompra(XmlOrden As XElement) As clsOrdenDeCompra
        Dim oOrden As clsOrdenDeCompra

        oOrden = New clsOrdenDeCompra
        '''''''''''''''  cabecera
        With oOrden
            .NOrden = XmlOrden.Elements("NroOrdenCompra").Value
            ' Callers test NOrden for Nothing to tell that the XML is not an order. The other
            ' fields are left unset on this path.
            If IsNothing(.NOrden) Then Return oOrden

            .NumeroPreventa = XmlOrden.Elements("NumeroPreventa").Value
            .NumeroImportacion = XmlOrden.Elements("NumeroImportacion").Value
            .TipoOrden = XmlOrden.Elements("TipoOrdenCompra").Value
            .FechaIngreso = XmlOrden.Elements("FechaIngreso").Value
            .Neto = XmlOrden.Elements("Neto").Value
            .Iva = XmlOrden.Elements("Iva").Value
            .Total = XmlOrden.Elements("Total").Value
            ' Plazo keeps only the first Plazo value, while CondicionPago below joins all of them.
            ' With 30 and 60, Plazo is "30" and CondicionPago is "30-60".
            .Plazo = XmlOrden.Elements("CondicionPago").Elements("Plazo").Value
            'buscar Condicion de pago CondicionPago
            Dim q = XmlOrden.Elements("CondicionPago").ToList
            Dim q2 = q.Elements("Plazo").ToList
            Dim cCondPago As String = ""
            Dim sSeparador As String = ""
            For Each elemento As XElement In q2
                cCondPago = cCondPago & sSeparador & elemento.Value
                sSeparador = "-"
            Next
            .CondicionPago = cCondPago
            '' sucursal
            With .Sucursal
                .IdSucursalCliente = XmlOrden.Elements("Sucursal").Elements("IdSucursalCliente").Value
                .NombreSucursal = XmlOrden.Elements("Sucursal").Elements("NombreSucursal").Value
                .DireccionSucursal = XmlOrden.Elements("Sucursal").Elements("DireccionSucursal").Value
                .Ciudad = XmlOrden.Elements("Sucursal").Elements("Ciudad").Value
                .Comuna = XmlOrden.Elements("Sucursal").Elements("Comuna").Value
                'buscar codigo sucursal segun cliente
                oSucursales.Buscar(.IdSucursalCliente, "URBANIZ")
                .Codigo = oSucursales.KOSU.Trim
            End With
            With .Proveedor
                .RutProveedor = XmlOrden.Elements("Proveedor").Elements("RutProveedor").Value
                ' The supplier code is the RUT part before the hyphen, passed through CLng so
                ' leading zeros drop. Example: "012345678-9" gives "12345678". A missing
                ' RutProveedor or a non-numeric prefix makes this line throw.
                .Codigo = CLng(oOrden.Proveedor.RutProveedor.Split("-"c)(0)).ToString
                .NombreFantasia = XmlOrden.Elements("Proveedor").Elements("NombreFantasia").Value
                .RazonSocial = XmlOrden.Elements("Proveedor").Elements("RazonSocial").Value
            End With
        End With
        '' productos
        With oOrden
            ' Collects the Producto children of all Detalle elements, in document order. An order
            ' without Detalle ends with an empty Productos list.
            Dim q = XmlOrden.Elements("Detalle").ToList
            Dim q2 = q.Elements("Producto").ToList
            '' recorrer
            For Each elemento As XElement In q2
                Dim oProducto As clsProducto
                oProducto = New clsProducto
                With oProducto
                    .CodigoProducto = elemento.Elements("CodigoProducto").Value
                    'buscar codigo array correlacion 
                    Dim foundRows() As DataRow
                    ' This is a DataTable filter expression, so quotes in the product code are
                    ' doubled to keep the literal intact. KOEN needs no escaping because Codigo
                    ' holds only the digits CLng produced.
                    foundRows = oCodAlt.Datos.Select("KOPRAL = '" & Replace(.CodigoProducto, "'", "''") & "' AND KOEN = '" + oOrden.Proveedor.Codigo + "'")
                    ' When no mapping exists, CodigoRandom is set to an empty string. When several
                    ' rows match, only the first row's KOPR is used.
                    If foundRows.Count = 0 Then
                        .CodigoRandom = ""
                    Else
                        .CodigoRandom = foundRows(0)("KOPR")
                    End If
                    .DescripcionProducto = elemento.Elements("DescripcionProducto").Value
                    .Cantidad = elemento.Elements("CantidadProducto").Value
                    .Unidad = elemento.Elements("UnidadProducto").Value
                    .MedidaProducto = elemento.Elements("MedidaProducto").Value
                    .PrecioListaProducto = elemento.Elements("PrecioListaProducto").Value
                    .DescuentoNormal1 = elemento.Elements("DescuentoNormal1").Value
                    .DescuentoNormal2 = elemento.Elements("DescuentoNormal2").Value
                    .DescuentoNormal3 = elemento.Elements("DescuentoNormal3").Value
                    .DescuentoOferta1 = elemento.Elements("DescuentoOferta1").Value
                    .DescuentoOferta2 = elemento.Elements("DescuentoOferta2").Value
                    .PrecioFinalProducto = elemento.Elements("PrecioFinalProducto").Value
                    .TotalProducto = elemento.Elements("TotalProducto").Value


                End With
                .Productos.Add(oProducto)
            Next
        End With
        Return oOrden
    End Function

    ''' <summary>
    ''' Order matters here. The lookup tables must be loaded before the optional autostart, because
    ''' the first timer tick already calls CargaOrdenCompra.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' recupera Valor de Iniciar automaticamente
        CBIniciarAutomaticamete.Checked = My.Settings.IniciarAutomatico
        ' Position and Size are stored as "x,y" and "w,h" by Form1_Move and Form1_ResizeEnd.
        ' Convert.ToInt16 accepts only values from -32768 to 32767 and throws on non-numeric
        ' parts.
        Dim coordenadas() As String = My.Settings.Position.Split(",")
        Me.Left = Convert.ToInt16(coordenadas(0))
        Me.Top = Convert.ToInt16(coordenadas(1))
        Dim tamanio() As String = My.Settings.Size.Split(",")
        Me.Width = Convert.ToInt16(tamanio(0))
        Me.Height = Convert.ToInt16(tamanio(1))
        ' preparamos tablas para consultas rapidas de codigo sucursal y codigo producto 
        oSucursales = New clsTablaTABSU
        oSucursales.ConnectionString = sConexion
        oSucursales.RecargaDatosTabla()
        oCodAlt = New clsTablaTABCODAL
        oCodAlt.ConnectionString = sConexion
        oCodAlt.RecargaDatosTabla()
        ' crear directorio de archivos recibidos si no existe 
        If Not System.IO.Directory.Exists(sGuardado) Then
            System.IO.Directory.CreateDirectory(sGuardado)
        End If
        ' Autostart reuses the button handler, so the timer, BtnDetener and Button1 end up in the
        ' same state as after a manual click.
        If CBIniciarAutomaticamete.Checked Then
            BtnAutomatico_Click(Me, New System.EventArgs)
        End If
        ' Form1_Move and Form1_ResizeEnd save nothing while Iniciando is True. It is cleared only
        ' after the restored bounds have been applied.
        Iniciando = False

    End Sub

    ''' <summary>
    ''' Button1 is disabled while the timer runs, so a manual download and the timed one are not
    ''' both available at once. BtnDetener_Click reverses these three settings.
    ''' </summary>
    Private Sub BtnAutomatico_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAutomatico.Click
        Timer1.Enabled = True
        BtnDetener.Visible = True
        Button1.Enabled = False
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        DescargaAutomatica()
    End Sub

    ''' <summary>
    ''' One timed download cycle: fetch an order, parse it and check MAEEOC. A new order gets its
    ''' XML file saved and is added with Agregar; a known one is rewritten with Guardar. Either way,
    ''' the download is then confirmed to the service.
    ''' </summary>
    Private Sub DescargaAutomatica()
        Dim XmlOrden As XElement
        Dim iContador As Integer
        Dim oOrden As clsOrdenDeCompra
        Dim oTabla As clsTablaMAEEOC
        oTabla = New clsTablaMAEEOC
        oTabla.ConnectionString = sConexion
        With oTabla


            Dim orden As New ServicioOC.DescargaOCAsociadosSoapClient
            orden.Open()
            Try
                XmlOrden = orden.obtenerOrdenCompra("OC7436", 1, 78222260)
            Catch ex As Exception
                ' Unlike Button1_Click, no message is shown. The tick ends at the next check, and
                ' the following tick tries again.
                XmlOrden = Nothing
                orden.Abort()
            End Try
            orden.Close()
            If IsNothing(XmlOrden) Then Exit Sub
            TextBox1.Text = XmlOrden.ToString
            oOrden = CargaOrdenCompra(XmlOrden)
            If IsNothing(oOrden.NOrden) Then Exit Sub
            '' buscar OC descargada
            iContador = .EjecutaQry("SELECT NroOrdenCompra from MAEEOC WHERE NroOrdenCompra = '" & Replace(oOrden.NOrden, "'", "''") & "'")

            ' The XML file is written only for orders not yet in MAEEOC, so a repeated order does
            ' not rewrite its file here.
            If iContador = 0 Then
                ''''''''''''''  si no la ha descargado 
                ''' guardar xml 
                Dim sPath As String
                sPath = RutaEnGuardado("OC_" & oOrden.NOrden & ".xml")
                If IsNothing(sPath) Then Exit Sub
                System.IO.File.WriteAllText(sPath, XmlOrden.ToString)
                .NroOrdenCompra = oOrden.NOrden
                .FechaIngreso = oOrden.FechaIngreso
                .Iva = oOrden.Iva
                .Neto = oOrden.Neto
                .NombreFantasia = oOrden.Proveedor.NombreFantasia
                .RazonSocial = oOrden.Proveedor.RazonSocial
                .RutProveedor = oOrden.Proveedor.RutProveedor
                .CodigoProveedor = oOrden.Proveedor.Codigo
                .IdSucursalCliente = oOrden.Sucursal.IdSucursalCliente
                .Sucursal = oOrden.Sucursal.Codigo
                .Total = oOrden.Total
                .XML = XmlOrden.ToString
                'buscar Condicion de pago CondicionPago
                Dim q = XmlOrden.Elements("CondicionPago").ToList
                Dim q2 = q.Elements("Plazo").ToList
                Dim cCondPago As String = ""
                Dim sSeparador As String = ""
                For Each elemento As XElement In q2
                    cCondPago = cCondPago & sSeparador & elemento.Value
                    sSeparador = "-"
                Next
                .CondicionPago = cCondPago
                .Agregar()
            Else
                ' For an order already stored, the fields are refilled from the latest download
                ' and saved with Guardar instead of Agregar.
                .NroOrdenCompra = oOrden.NOrden
                .FechaIngreso = oOrden.FechaIngreso
                .Iva = oOrden.Iva
                .Neto = oOrden.Neto
                .NombreFantasia = oOrden.Proveedor.NombreFantasia
                .RazonSocial = oOrden.Proveedor.RazonSocial
                .RutProveedor = oOrden.Proveedor.RutProveedor
                .CodigoProveedor = oOrden.Proveedor.Codigo
                .IdSucursalCliente = oOrden.Sucursal.IdSucursalCliente
                .Sucursal = oOrden.Sucursal.Codigo
                .Total = oOrden.Total
                .XML = XmlOrden.ToString
                'buscar Condicion de pago CondicionPago
                Dim q = XmlOrden.Elements("CondicionPago").ToList
                Dim q2 = q.Elements("Plazo").ToList
                Dim cCondPago As String = ""
                Dim sSeparador As String = ""
                For Each elemento As XElement In q2
                    cCondPago = cCondPago & sSeparador & elemento.Value
                    sSeparador = "-"
                Next
                .CondicionPago = cCondPago
                .Guardar()
            End If

            '' Informar Servicio que descarga ok
            Dim servicio As New DescarOC.ServicioOC.DescargaOCAsociadosSoapClient
            servicio.Open()
            Try
                servicio.ordenCompraDescargada("OC7436", 1, 78222260, oOrden.NOrden)
            Catch ex As Exception
                ' An order left unconfirmed is handed out again, and a later tick confirms it.
                servicio.Abort()
            End Try
            servicio.Close()


        End With

    End Sub

    Private Sub BtnDetener_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDetener.Click
        Timer1.Enabled = False
        BtnDetener.Visible = False
        Button1.Enabled = True
    End Sub

    ''' <summary>
    ''' Stops automatic mode first, which also re-enables Button1. The selected files are then
    ''' processed one by one; an exception in one file stops the files after it.
    ''' </summary>
    Private Sub BtnCargarDeXml_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCargarDeXml.Click
        BtnDetener_Click(Me, New System.EventArgs)
        Dim oFs As OpenFileDialog
        oFs = New OpenFileDialog
        oFs.Title = "Cargar OCC desde archivo"
        oFs.Filter = "Archivos xml (*.xml)|*.xml|Todos los Archivos (*.*)|*.*"
        oFs.Multiselect = True
        If oFs.ShowDialog() = Windows.Forms.DialogResult.OK Then
            For Each sFile As String In oFs.FileNames
                CargaDeArchivo(sFile)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Imports one saved order file using the same insert-or-update rule as the timed path. It
    ''' writes no file under sGuardado and sends nothing to the service.
    ''' </summary>
    Private Sub CargaDeArchivo(sArchivo As String)
        Dim XmlOrden As XElement
        Dim iContador As Integer
        Dim oOrden As clsOrdenDeCompra
        Dim oTabla As clsTablaMAEEOC
        oTabla = New clsTablaMAEEOC
        oTabla.ConnectionString = sConexion
        With oTabla
            ' Load parses the whole file, and its root element is treated as the order.
            XmlOrden = XElement.Load(sArchivo)
            If IsNothing(XmlOrden) Then Exit Sub
            TextBox1.Text = XmlOrden.ToString
            oOrden = CargaOrdenCompra(XmlOrden)
            If IsNothing(oOrden.NOrden) Then Exit Sub
            '' buscar OC descargada
            iContador = .EjecutaQry("SELECT * from MAEEOC WHERE NroOrdenCompra = '" & Replace(oOrden.NOrden, "'", "''") & "'")
            If iContador = 0 Then
                .NroOrdenCompra = oOrden.NOrden
                .FechaIngreso = oOrden.FechaIngreso
                .Iva = oOrden.Iva
                .Neto = oOrden.Neto
                .NombreFantasia = oOrden.Proveedor.NombreFantasia
                .RazonSocial = oOrden.Proveedor.RazonSocial
                .RutProveedor = oOrden.Proveedor.RutProveedor
                .CodigoProveedor = oOrden.Proveedor.Codigo
                .IdSucursalCliente = oOrden.Sucursal.IdSucursalCliente
                .Sucursal = oOrden.Sucursal.Codigo
                .Total = oOrden.Total
                .XML = XmlOrden.ToString
                'buscar Condicion de pago CondicionPago
                Dim q = XmlOrden.Elements("CondicionPago").ToList
                Dim q2 = q.Elements("Plazo").ToList
                Dim cCondPago As String = ""
                Dim sSeparador As String = ""
                For Each elemento As XElement In q2
                    cCondPago = cCondPago & sSeparador & elemento.Value
                    sSeparador = "-"
                Next
                .CondicionPago = cCondPago
                .Agregar()
            Else
                .NroOrdenCompra = oOrden.NOrden
                .FechaIngreso = oOrden.FechaIngreso
                .Iva = oOrden.Iva
                .Neto = oOrden.Neto
                .NombreFantasia = oOrden.Proveedor.NombreFantasia
                .RazonSocial = oOrden.Proveedor.RazonSocial
                .RutProveedor = oOrden.Proveedor.RutProveedor
                .CodigoProveedor = oOrden.Proveedor.Codigo
                .IdSucursalCliente = oOrden.Sucursal.IdSucursalCliente
                .Sucursal = oOrden.Sucursal.Codigo
                .Total = oOrden.Total
                .XML = XmlOrden.ToString
                'buscar Condicion de pago CondicionPago
                Dim q = XmlOrden.Elements("CondicionPago").ToList
                Dim q2 = q.Elements("Plazo").ToList
                Dim cCondPago As String = ""
                Dim sSeparador As String = ""
                For Each elemento As XElement In q2
                    cCondPago = cCondPago & sSeparador & elemento.Value
                    sSeparador = "-"
                Next
                .CondicionPago = cCondPago
                .Guardar()
            End If

        End With
    End Sub

    ''' <summary>
    ''' This also fires when Form1_Load copies the stored value into the checkbox and that changes
    ''' its state, which saves the same value back.
    ''' </summary>
    Private Sub CBIniciarAutomaticamete_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBIniciarAutomaticamete.CheckedChanged
        My.Settings.IniciarAutomatico = CBIniciarAutomaticamete.Checked
        My.Settings.Save()
    End Sub

    Private Sub Form1_Move(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Move
        ' Move fires on every step of a drag, so settings are saved repeatedly. ResizeEnd below
        ' saves once per user resize. A minimized window's position is off-screen and is not saved.
        If Iniciando OrElse Me.WindowState = FormWindowState.Minimized Then Return
        ' Written as "left,top", the format Form1_Load splits on the comma.
        My.Settings.Position = Me.Left.ToString & "," & Me.Top.ToString
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Saved only at the end of a user resize, in the "width,height" form Form1_Load reads back.
    ''' </summary>
    Private Sub Form1_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        If Iniciando Then Return
        My.Settings.Size = Me.Width.ToString & "," & Me.Height.ToString
        My.Settings.Save()
    End Sub
End Class
