' Stand-in for the customer's order web service (SOAP 1.1), which can't be had on this machine;
' it is not part of DescarOC. It answers the two operations that DescarOC's client
' ServicioOC.DescargaOCAsociadosSoapClient calls:
' - obtenerOrdenCompra hands out the oldest order not yet confirmed from a folder of order XML
'   files (one OrdenCompra element a file), or no order when none is pending;
' - ordenCompraDescargada confirms the order with that NroOrdenCompra by moving its file into the
'   subfolder descargadas, so it is not handed out again, and answers with a short acknowledgment.
' Usage: ServicioOC <prefix, e.g. http://127.0.0.1:8731/> <folder of orders>
Module ServicioOC
    Private ReadOnly nsSoap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly nsServicio As XNamespace = "http://tempuri.org/"
    Private sCarpeta As String

    Sub Main(args As String())
        sCarpeta = args(1)
        Dim oEscucha As New HttpListener
        oEscucha.Prefixes.Add(args(0))
        oEscucha.Start()
        Console.WriteLine("ServicioOC escuchando en " & args(0) & ", pedidos en " & sCarpeta)
        Do
            Dim oContexto As HttpListenerContext = oEscucha.GetContext()
            Dim xCuerpo As XElement
            Try
                Dim xOperacion As XElement = XDocument.Load(oContexto.Request.InputStream).Root.Element(nsSoap + "Body").Elements().First()
                Dim sOperacion As String = xOperacion.Name.LocalName
                Dim xResultado As XElement
                Select Case sOperacion
                    Case "obtenerOrdenCompra"
                        xResultado = Pendiente()
                    Case "ordenCompraDescargada"
                        xResultado = Confirmar(xOperacion.Element(nsServicio + "nroOrdenCompra").Value)
                    Case Else
                        Throw New NotSupportedException("Operacion desconocida: " & sOperacion)
                End Select
                xCuerpo = New XElement(nsServicio + (sOperacion & "Response"))
                If xResultado IsNot Nothing Then xCuerpo.Add(New XElement(nsServicio + (sOperacion & "Result"), xResultado))
                oContexto.Response.StatusCode = 200
            Catch ex As Exception
                xCuerpo = New XElement(nsSoap + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", ex.Message))
                oContexto.Response.StatusCode = 500
            End Try
            Dim xSobre As New XElement(nsSoap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", nsSoap), New XElement(nsSoap + "Body", xCuerpo))
            Dim aRespuesta As Byte() = Text.Encoding.UTF8.GetBytes(xSobre.ToString(SaveOptions.DisableFormatting))
            oContexto.Response.ContentType = "text/xml; charset=utf-8"
            oContexto.Response.OutputStream.Write(aRespuesta, 0, aRespuesta.Length)
            oContexto.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' The files still in the folder are the pending orders, the oldest first.
    ''' </summary>
    Private Function Archivos() As IEnumerable(Of FileInfo)
        Return New DirectoryInfo(sCarpeta).GetFiles("*.xml").OrderBy(Function(f) f.LastWriteTimeUtc).ThenBy(Function(f) f.Name)
    End Function

    Private Function Pendiente() As XElement
        Dim oArchivo As FileInfo = Archivos().FirstOrDefault()
        If oArchivo Is Nothing Then Return Nothing
        Return XElement.Load(oArchivo.FullName)
    End Function

    Private Function Confirmar(sNroOrdenCompra As String) As XElement
        For Each oArchivo As FileInfo In Archivos()
            If XElement.Load(oArchivo.FullName).Element("NroOrdenCompra")?.Value = sNroOrdenCompra Then
                Directory.CreateDirectory(Path.Combine(sCarpeta, "descargadas"))
                oArchivo.MoveTo(Path.Combine(sCarpeta, "descargadas", oArchivo.Name), True)
                Return New XElement("Resultado", "OK")
            End If
        Next
        Return New XElement("Resultado", "NO EXISTE")
    End Function
End Module
