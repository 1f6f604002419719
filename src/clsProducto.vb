''' <summary>
''' One product line of an order. CodigoRandom is the own product code taken from TABCODAL.KOPR, or
''' "" when the product is not mapped.
''' </summary>
Public Class clsProducto
    Public Property CodigoProducto As String
    Public Property CodigoRandom As String
    Public Property DescripcionProducto As String
    Public Property Cantidad As String
    Public Property Unidad As String
    Public Property MedidaProducto As String
    Public Property PrecioListaProducto As String
    Public Property DescuentoNormal1 As String
    Public Property DescuentoNormal2 As String
    Public Property DescuentoNormal3 As String
    Public Property DescuentoOferta1 As String
    Public Property DescuentoOferta2 As String
    Public Property PrecioFinalProducto As String
    Public Property TotalProducto As String
End Class
