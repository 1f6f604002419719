''' <summary>
''' Client of the customer's order web service (SOAP 1.1). The endpoint is the one named
''' DescargaOCAsociadosSoap in the program's config.
''' </summary>
Namespace ServicioOC

    <System.ServiceModel.ServiceContractAttribute([Namespace]:="http://tempuri.org/", ConfigurationName:="ServicioOC.DescargaOCAsociadosSoap")> _
    Public Interface DescargaOCAsociadosSoap

        ' Returns the next order not yet confirmed, or Nothing when there is none.
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/obtenerOrdenCompra", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute()> _
        Function obtenerOrdenCompra(ByVal usuario As String, ByVal numero As Integer, ByVal rut As Integer) As System.Xml.Linq.XElement

        ' Confirms that the order was downloaded, so it is not handed out again.
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ordenCompraDescargada", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute()> _
        Function ordenCompraDescargada(ByVal usuario As String, ByVal numero As Integer, ByVal rut As Integer, ByVal nroOrdenCompra As String) As System.Xml.Linq.XElement
    End Interface

    Partial Public Class DescargaOCAsociadosSoapClient
        Inherits System.ServiceModel.ClientBase(Of DescargaOCAsociadosSoap)
        Implements DescargaOCAsociadosSoap

        Public Sub New()
            MyBase.New()
        End Sub

        Public Function obtenerOrdenCompra(ByVal usuario As String, ByVal numero As Integer, ByVal rut As Integer) As System.Xml.Linq.XElement Implements DescargaOCAsociadosSoap.obtenerOrdenCompra
            Return MyBase.Channel.obtenerOrdenCompra(usuario, numero, rut)
        End Function

        Public Function ordenCompraDescargada(ByVal usuario As String, ByVal numero As Integer, ByVal rut As Integer, ByVal nroOrdenCompra As String) As System.Xml.Linq.XElement Implements DescargaOCAsociadosSoap.ordenCompraDescargada
            Return MyBase.Channel.ordenCompraDescargada(usuario, numero, rut, nroOrdenCompra)
        End Function
    End Class
End Namespace
