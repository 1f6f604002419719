''' <summary>
''' A purchase order as read from the service's XML by Form1.CargaOrdenCompra: its header, the
''' customer's branch, the supplier and the products.
''' </summary>
Public Class clsOrdenDeCompra
    Public Property NOrden As String
    Public Property NumeroPreventa As String
    Public Property NumeroImportacion As String
    Public Property TipoOrden As String
    Public Property FechaIngreso As Date
    Public Property Neto As Double
    Public Property Iva As Double
    Public Property Total As Double
    Public Property Plazo As String
    Public Property CondicionPago As String
    Public Property Sucursal As New clsSucursal
    Public Property Proveedor As New clsProveedor
    Public Property Productos As New List(Of clsProducto)
End Class

''' <summary>
''' The customer's branch. Codigo is the branch code taken from TABSU.KOSU.
''' </summary>
Public Class clsSucursal
    Public Property IdSucursalCliente As String
    Public Property NombreSucursal As String
    Public Property DireccionSucursal As String
    Public Property Ciudad As String
    Public Property Comuna As String
    Public Property Codigo As String
End Class

''' <summary>
''' The supplier. Codigo is the part of the RUT before the dash, as a number.
''' </summary>
Public Class clsProveedor
    Public Property RutProveedor As String
    Public Property Codigo As String
    Public Property NombreFantasia As String
    Public Property RazonSocial As String
End Class
