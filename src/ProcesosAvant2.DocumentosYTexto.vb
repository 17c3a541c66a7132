' Requests an insurance policy's documents from a SOAP service by policy number and turns them
' into a queue of Documento objects, logging the outgoing request and the reply as XML files
' through SerializarObjeto. The other shared helpers remove fixed default XML namespace
' declarations from text, serialize any object to XML, decode UTF-8 bytes and strip an "AV" prefix
' from identifiers. The document request uses the class's usuario and contraseña values for
' authentication.
Imports bdGestionSeltefen.RSAvant2
Imports tsl5

Partial Public Class ProcesosAvant2

    ''' <summary>
    ''' The returned queue is never Nothing and stays empty on any failure. info ends as the
    ''' exception message, the service's text reply or the response code, and exito is True only
    ''' when documents arrived as byte arrays with code "SUCCESS".
    ''' </summary>
    Public Shared Function SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza(ByVal policyNumber As String, Optional ByRef info As String = "", Optional ByRef exito As Boolean = False) As Queue(Of Documento)
        bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", Enumeraciones.TipoLog.DEBUG, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza()`.", "", False, "", False, Nothing)
        Dim listaDocumentos As New Queue(Of Documento)
        exito = False
        Dim cliente As New bdGestionSeltefen.RSAvant2.AvantIntegration2_72Client
        ' The user agent carries the running assembly's version number.
        cliente.Endpoint.Behaviors.Add(New HttpUserAgentEndpointBehavior(String.Format("Servicio Gestión Seltefen {0}", Reflection.Assembly.GetExecutingAssembly().GetName().Version)))
        Dim parametros As New getPolicyDocumentRequest() With {
                    .authentication = New Authentication() With {
                    .key = contraseña,
                    .user = usuario
                    },
                    .Item = policyNumber
                }
        ' The key is masked only while the request is serialized for the log, so the written file
        ' shows the mask; it is restored before the real call.
        parametros.authentication.key = "********"
        bdGestionSeltefen.Utilidades.AñadeLogNombreConFicheroTexto("Avant2", Enumeraciones.TipoLog.DEBUG, "Fichero generado para enviar al método API `getPolicyDocument` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza()`.", "getPolicyDocumentRequest-" & policyNumber.Trim() & ".xml", SerializarObjeto(parametros), False, "", False, Nothing)
        parametros.authentication.key = contraseña
        Dim resultado As getPolicyDocumentResponse = Nothing
        Try
            resultado = cliente.getPolicyDocument(parametros)
        Catch ex As Exception
            info = ex.Message
            bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", Enumeraciones.TipoLog.EXCEPCION, "Excepción al llamar al método `cliente.getPolicyDocument` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza()`.", "", False, "", True, ex)
        Finally
            ' Closing a faulted channel would throw, so a faulted client is aborted instead.
            If cliente.State = ServiceModel.CommunicationState.Faulted Then cliente.Abort() Else cliente.Close()
        End Try
        If resultado IsNot Nothing Then
            bdGestionSeltefen.Utilidades.AñadeLogNombreConFicheroTexto("Avant2", Enumeraciones.TipoLog.DEBUG, "Fichero obtenido desde el método API `getPolicyDocument` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza()`.", "getPolicyDocumentResult-" & policyNumber.Trim() & ".xml", SerializarObjeto(resultado), False, "", False, Nothing)
            ' The reply's Item is either a text message, treated as an error and passed out in
            ' info, or a list of issued products.
            If resultado.Item.GetType() Is GetType(String) Then
                exito = False
                info = resultado.Item
            Else
                Dim listaProductos As IssuedProductsList = resultado.Item
                ' Only the first issued product's documents are read.
                Dim producto As IssuedProduct = listaProductos.issuedProduct.First()
                ' Documents are copied only when the first one's content is a byte array;
                ' otherwise info still gets the code but the queue stays empty.
                If producto.documents IsNot Nothing AndAlso producto.documents.Count > 0 AndAlso producto.documents.First().documentContent.GetType() Is GetType(Byte()) Then
                    info = resultado.code
                    For Each documento In producto.documents
                        listaDocumentos.Enqueue(New Documento() With {
                        .nombre = documento.documentName,
                        .tipo = documento.documentType,
                        .contenido = documento.documentContent
                        })
                    Next
                Else
                    info = resultado.code
                End If
                ' For example, code "SUCCESS" with two documents gives True, while the same code
                ' with no documents gives False.
                If resultado.code = "SUCCESS" AndAlso listaDocumentos.Count > 0 AndAlso listaDocumentos.Peek().contenido.GetType() Is GetType(Byte()) Then
                    exito = True
                Else
                    exito = False
                End If
            End If
        End If
        bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", Enumeraciones.TipoLog.DEBUG, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza()`.", "", False, "", False, Nothing)
        Return listaDocumentos
    End Function

    Public Shared Function EliminarNamespacesCodeoscopic(sXML As String) As String
        ' Only these exact attribute strings, with double quotes and no prefix, are removed;
        ' prefixed declarations such as xmlns:x stay.
        Return sXML.Replace("xmlns=""http://www.w3.org/2003/05/soap-envelope""", "").
            Replace("xmlns=""http://www.codeoscopic.com/avant/2011/ws/XMLSchema""", "").
            Replace("xmlns=""http://www.codeoscopic.com/avant/2011/car/XMLSchema""", "").
            Replace("xmlns=""http://www.codeoscopic.com/avant/2016/ws/XMLSchema""", "").
            Replace("xmlns=""http://www.codeoscopic.com/avant/2016/car/XMLSchema""", "").
            Replace("xmlns=""http://www.codeoscopic.com/avant/2016/home/XMLSchema""", "").
            Replace("xmlns=""http://www.codeoscopic.com/avant/2011/XMLSchema""", "")
    End Function

    Public Shared Function SerializarObjeto(obj As Object) As String
        ' The runtime type is used, so a derived object is serialized with its own members.
        Dim ser As New Xml.Serialization.XmlSerializer(obj.GetType)
        Dim sw As New IO.StringWriter
        ser.Serialize(sw, obj)
        Return sw.ToString
    End Function

    Public Shared Function ConvertirDesdeArrayBytesHastaCadenaUTF8(array As Byte()) As String
        Return System.Text.Encoding.UTF8.GetString(array)
    End Function

    Public Shared Function LimpiarID(id As String)
        Dim resultado As String = ""
        ' An id must be longer than three characters and start with "AV" to be trimmed: "AV123"
        ' becomes "123", while "AV1" and Nothing come back unchanged.
        If id IsNot Nothing AndAlso id.Length > 3 AndAlso id.StartsWith("AV") Then
            resultado = id.Substring(2, id.Length - 2)
        Else
            resultado = id
        End If
        Return resultado
    End Function

End Class
