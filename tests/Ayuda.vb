' The tests share the stand-ins' database, folders and the program's settings, so they run one
' at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers of the tests: the stand-ins' database and folders, orders as the service sends them,
''' and the way into the members that Form1 keeps private.
''' </summary>
Module Ayuda
    Public ReadOnly sConexion As String = ConfigurationManager.AppSettings("sConexion")
    Public ReadOnly sGuardado As String = ConfigurationManager.AppSettings("sGuardado")
    Public ReadOnly sOrdenes As String = Path.Combine(If(Environment.GetEnvironmentVariable("DESCAROC_RUN"), "/tmp/descaroc"), "ordenes")
    Private Const Privado As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Empties the three tables, the order service's folder and sGuardado, and puts the settings
    ''' back to their defaults.
    ''' </summary>
    Public Sub Reiniciar()
        For Each sTabla As String In {"MAEEOC", "TABSU", "TABCODAL"}
            Sql("DELETE FROM " & sTabla)
        Next
        For Each sCarpeta As String In {sOrdenes, sGuardado}
            If Directory.Exists(sCarpeta) Then Directory.Delete(sCarpeta, True)
        Next
        Directory.CreateDirectory(sOrdenes)
        Ajustes.Reset()
    End Sub

    ''' <summary>
    ''' Runs a statement through the SQL Server stand-in and returns the first value it reads.
    ''' </summary>
    Public Function Sql(sSql As String) As Object
        Using oCon As New SqlConnection(sConexion)
            oCon.Open()
            Return New SqlCommand(sSql, oCon).ExecuteScalar()
        End Using
    End Function

    Public ReadOnly Property Ajustes As ApplicationSettingsBase
        Get
            Return Type.GetType("DescarOC.My.MySettings, DescarOC").GetProperty("Default").GetValue(Nothing)
        End Get
    End Property

    Public Function Orden(sNro As String, Optional sSucursal As String = "100", Optional dTotal As Double = 1190.5) As XElement
        Return <OrdenCompra>
                   <NroOrdenCompra><%= sNro %></NroOrdenCompra>
                   <NumeroPreventa>55</NumeroPreventa>
                   <TipoOrdenCompra>N</TipoOrdenCompra>
                   <FechaIngreso>2026-12-01</FechaIngreso>
                   <Neto>1000.5</Neto>
                   <Iva>190</Iva>
                   <Total><%= dTotal %></Total>
                   <CondicionPago><Plazo>30</Plazo><Plazo>60</Plazo></CondicionPago>
                   <Sucursal><IdSucursalCliente><%= sSucursal %></IdSucursalCliente><NombreSucursal>Centro</NombreSucursal></Sucursal>
                   <Proveedor><RutProveedor>07654321-K</RutProveedor><NombreFantasia>Pernos</NombreFantasia><RazonSocial>Pernos Ltda</RazonSocial></Proveedor>
                   <Detalle><Producto><CodigoProducto>P1</CodigoProducto><CantidadProducto>10</CantidadProducto></Producto></Detalle>
               </OrdenCompra>
    End Function

    ''' <summary>
    ''' Leaves an order for the order service stand-in to hand out; files go out in name order.
    ''' </summary>
    Public Sub Pendiente(sArchivo As String, xOrden As XElement)
        xOrden.Save(Path.Combine(sOrdenes, sArchivo))
    End Sub

    Public Function Llamar(o As Object, sMetodo As String, ParamArray aArgumentos() As Object) As Object
        Dim aTipos As Type() = aArgumentos.Select(Function(a) a.GetType()).ToArray()
        Return o.GetType().GetMethod(sMetodo, Privado, Nothing, aTipos, Nothing).Invoke(o, aArgumentos)
    End Function

    Public Function Campo(o As Object, sCampo As String) As Object
        Return o.GetType().GetField(sCampo, Privado).GetValue(o)
    End Function

    Public Sub Clic(f As Form, sBoton As String)
        CType(f.Controls(sBoton), Button).PerformClick()
    End Sub

    Public Function Reloj(f As Form1) As Timer
        Return f.GetType().GetProperty("Timer1", Privado).GetValue(f)
    End Function

    ''' <summary>
    ''' One tick of Timer1, raised as the timer raises it.
    ''' </summary>
    Public Sub Tic(f As Form1)
        Llamar(Reloj(f), "OnTick", EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Runs accion, closing each message box that it shows, and returns their texts.
    ''' </summary>
    Public Function Mensajes(accion As Action) As List(Of String)
        Dim lTextos As New List(Of String)
        Dim oReloj As New Timer With {.Interval = 100}
        AddHandler oReloj.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If f.GetType().Name = "MessageBoxForm" Then
                                            lTextos.Add(f.GetType().GetField("msgbox_text", Privado).GetValue(f))
                                            f.Close()
                                        End If
                                    Next
                                End Sub
        oReloj.Start()
        Try
            accion()
        Finally
            oReloj.Dispose()
        End Try
        Return lTextos
    End Function
End Module
