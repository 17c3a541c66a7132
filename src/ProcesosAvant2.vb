Imports System.Xml.Serialization
Imports bdGestionSeltefen.RSAvant2
Imports bdGestionSeltefen.Utilidades
Imports tsl5.Enumeraciones
Imports bdGestionSeltefen

Partial Public Class ProcesosAvant2
    ''' <summary>
    ''' Account name placed in the authentication block of every request this class builds. It is
    ''' shared by all methods and never changes at run time.
    ''' </summary>
    Private Shared usuario As String = "<API_USER>"
    ''' <summary>
    ''' Key sent alongside usuario in each request. The request logging below detaches the whole
    ''' authentication block first, so neither value is written to the XML log files.
    ''' </summary>
    Private Shared contraseña As String = "<API_KEY>"

#Region "➗Presupuestos"
    ''' <summary>
    ''' Turns a serialized byte array back into a single QuotationSummary through
    ''' tsl5.Utilidades.Deserializa. It returns that result cast to the quotation type and makes no
    ''' checks of its own.
    ''' </summary>
    Public Shared Function DatosAvant(b As Byte()) As bdGestionSeltefen.RSAvant2.QuotationSummary
        Dim quotationSummary As bdGestionSeltefen.RSAvant2.QuotationSummary
        quotationSummary = tsl5.Utilidades.Deserializa(b, GetType(bdGestionSeltefen.RSAvant2.QuotationSummary))
        Return quotationSummary

    End Function


    ''' <summary>
    ''' Searches quotations issued between two dates and returns the whole result list. info and
    ''' exito are outputs reset on entry; service-call exceptions are caught and reported through
    ''' info rather than thrown.
    ''' </summary>
    Public Shared Function SolicitarBusquedaPresupuestosPorFecha(fechaDesde As DateTime, Optional fechaHasta As DateTime = Nothing, Optional busquedaExtendida As Boolean = False, Optional estadoEmitidas As Boolean = True, Optional ByRef info As String = "", Optional ByRef exito As Boolean = False) As List(Of bdGestionSeltefen.RSAvant2.QuotationSummary)
        Utilidades.AñadeLogNombre("Avant2", TipoLog.DEBUG, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha()`.")
        Dim lista As List(Of bdGestionSeltefen.RSAvant2.QuotationSummary) = Nothing
        Dim quotationstateId As String = "0"

        ' A DateTime parameter left at its default equals Nothing (DateTime.MinValue), so an
        ' omitted end date becomes the current moment. An explicit MinValue is treated the same
        ' way.
        If fechaHasta = Nothing Then fechaHasta = Now
        ' The state filter is always sent: "4" when estadoEmitidas is True, otherwise "0".
        If estadoEmitidas Then quotationstateId = "4"
        exito = False
        info = ""
        '--- Nueva llamada con API WCF
        Dim cliente As New RSAvant2.AvantIntegration2_72Client
        ' Each client gets a User-Agent behavior that carries the executing assembly's version, so
        ' every call identifies which build of the service made it.
        cliente.Endpoint.Behaviors.Add(New tsl5.HttpUserAgentEndpointBehavior(String.Format("Servicio Gestión Seltefen {0}", Reflection.Assembly.GetExecutingAssembly.GetName.Version)))
        Dim req As New searchQuotationsRequest
        req.authentication = New Authentication
        req.authentication.key = contraseña
        req.authentication.user = usuario
        req.extended = busquedaExtendida
        ' The proxy follows the XmlSerializer Specified pattern: a value-type field is written to
        ' the request only when its matching Specified flag is True, so each value set here needs
        ' its flag.
        req.extendedSpecified = True
        req.filter = New QuotationSearchFilter
        req.filter.fromIssueDate = fechaDesde
        req.filter.fromIssueDateSpecified = True
        req.filter.toIssueDate = fechaHasta
        req.filter.toIssueDateSpecified = True
        req.filter.stateId = quotationstateId
        req.filter.stateIdSpecified = True
        Dim respuesta As RSAvant2.searchQuotationsResponse = Nothing
        Dim listaResultados As RSAvant2.QuotationSearchResultsList = Nothing
        Dim listaPresupuestosAvant As List(Of bdGestionSeltefen.RSAvant2.QuotationSummary) = Nothing
        Dim mensaje As String = "Fichero generado para enviar al método API `searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha()`."
        ' The credentials are detached before the request is serialized for the debug log and
        ' reattached right after. The service call must come after the reattach, or the request
        ' would carry no authentication.
        Dim autenticacion As Authentication = req.authentication
        req.authentication = Nothing
        Utilidades.AñadeLogNombreConFicheroTexto("Avant2", tsl5.Enumeraciones.TipoLog.DEBUG, mensaje, "searchQuotationsRequest.xml", SerializarObjeto(req))
        req.authentication = autenticacion
        Try
            ' Exceptions here are logged and turned into info, leaving respuesta as Nothing so the
            ' method returns Nothing with exito False.
            respuesta = cliente.searchQuotations(req)
        Catch ex As Exception
            info = ex.Message
            Utilidades.AñadeLogNombre("Avant2", TipoLog.EXCEPCION, "Excepción al llamar al método `cliente.searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha()`.", "", False, "", True, ex)
        Finally
            ' A faulted WCF channel cannot be closed cleanly, so it is aborted; otherwise Close
            ' ends the session normally. This runs whether or not the call threw.
            If cliente.State = ServiceModel.CommunicationState.Faulted Then cliente.Abort() Else cliente.Close()
        End Try
        If respuesta IsNot Nothing Then
            mensaje = "Fichero obtenido desde el método API `searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha()`."
            ' The full response, including any error text, is written to a log file before it is
            ' interpreted.
            Utilidades.AñadeLogNombreConFicheroTexto("Avant2", tsl5.Enumeraciones.TipoLog.DEBUG, mensaje, "searchQuotationsResult.xml", SerializarObjeto(respuesta))
            ' Item is a choice field typed as Object: it holds the results list on success, or a
            ' String carrying a message. Success needs both the SUCCESS code and the list type.
            If respuesta.code = "SUCCESS" AndAlso respuesta.Item.GetType Is GetType(RSAvant2.QuotationSearchResultsList) Then
                listaResultados = respuesta.Item
                info = respuesta.code
                exito = True
            Else
                ' A results list that arrives with a code other than SUCCESS still counts as a
                ' failure, and only the code is reported.
                If respuesta.Item.GetType Is GetType(RSAvant2.QuotationSearchResultsList) Then
                    info = respuesta.code
                ElseIf respuesta.code = "FAILURE" AndAlso respuesta.Item.GetType Is GetType(String) Then
                    ' For a FAILURE with a text message the filter dates are appended, as in
                    ' "FAILURE — message — Fecha inicio: … — Fecha fin: …", so the rejected range
                    ' shows in info.
                    info = String.Format("{0} — {1} — Fecha inicio: {2} — Fecha fin: {3}", respuesta.code, respuesta.Item, req.filter.fromIssueDate, req.filter.toIssueDate)
                Else
                    info = String.Format("{0} — {1}: {2}", respuesta.code, "La respuesta recibida es de un tipo inesperado", respuesta.Item.GetType)
                End If
            End If
            If exito Then
                ' The service may leave out the quotation array when nothing matches. Coalescing
                ' to an empty array means success yields an empty list, while Nothing is returned
                ' only on failure.
                listaPresupuestosAvant = If(listaResultados.quotation, Array.Empty(Of QuotationSummary)).ToList()
                Debug.WriteLine(listaPresupuestosAvant.Count)
                lista = listaPresupuestosAvant
            End If
        End If

        Utilidades.AñadeLogNombre("Avant2", TipoLog.DEBUG, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha()`.")

        ' Nothing here means the call threw, no response arrived, or the code was not SUCCESS.
        ' exito and info tell these cases apart.
        Return lista
    End Function

    ''' <summary>
    ''' Looks up one quotation by its ID, using fechaEmision only as the lower issue-date bound.
    ''' Unlike the date search, a service-call exception is rethrown to the caller after logging.
    ''' </summary>
    Public Shared Function SolicitarBusquedaPresupuestoUnicoPorQuotationID(quotationID As Integer, fechaEmision As DateTime, Optional busquedaExtendida As Boolean = True, Optional ByRef info As String = "", Optional ByRef exito As Boolean = False, Optional estadoEmitidas As Boolean = True) As bdGestionSeltefen.RSAvant2.QuotationSummary
        Utilidades.AñadeLogNombre("Avant2", TipoLog.DEBUG, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorQuotationID()`.")
        Dim presupuesto As bdGestionSeltefen.RSAvant2.QuotationSummary = Nothing
        Dim quotationstateId As String = "0"
        ' The busquedaExtendida argument is overwritten here, so every request from this method
        ' asks for the extended result whatever the caller passes.
        busquedaExtendida = True
        If estadoEmitidas Then quotationstateId = "4"
        exito = False
        info = ""
        '--- Nueva llamada con API WCF
        Dim cliente As New RSAvant2.AvantIntegration2_72Client
        cliente.Endpoint.Behaviors.Add(New tsl5.HttpUserAgentEndpointBehavior(String.Format("Servicio Gestión Seltefen {0}", Reflection.Assembly.GetExecutingAssembly.GetName.Version)))
        Dim req As New searchQuotationsRequest
        req.authentication = New Authentication
        req.authentication.key = contraseña
        req.authentication.user = usuario
        req.extended = busquedaExtendida
        req.extendedSpecified = True
        req.filter = New QuotationSearchFilter
        req.filter.quotationId = quotationID
        req.filter.quotationIdSpecified = True
        ' stateId can only be "4" or "0" here, so the state filter is sent only when
        ' estadoEmitidas is True. With False, no state restriction is applied.
        If quotationstateId > 0 Then
            req.filter.stateId = quotationstateId
            req.filter.stateIdSpecified = True
        End If
        ' No toIssueDate is set, so the search is open-ended after fechaEmision.
        req.filter.fromIssueDate = fechaEmision
        req.filter.fromIssueDateSpecified = True
        Dim respuesta As RSAvant2.searchQuotationsResponse = Nothing
        Dim listaResultados As RSAvant2.QuotationSearchResultsList = Nothing
        Dim listaPresupuestosAvant As List(Of bdGestionSeltefen.RSAvant2.QuotationSummary) = Nothing
        Dim mensaje As String = "Fichero generado para enviar al método API `searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorQuotationID()`."
        Dim autenticacion As Authentication = req.authentication
        req.authentication = Nothing
        ' Log file names carry the quotation ID, which keeps the request and response files of
        ' different lookups apart.
        Utilidades.AñadeLogNombreConFicheroTexto("Avant2", TipoLog.DEBUG, mensaje, $"searchQuotationsRequest-Extended-{quotationID.ToString}.xml", SerializarObjeto(req))
        req.authentication = autenticacion
        Try
            respuesta = cliente.searchQuotations(req)
        Catch ex As Exception
            info = ex.Message
            Utilidades.AñadeLogNombre("Avant2", TipoLog.EXCEPCION, "Excepción al llamar al método `cliente.searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorQuotationID()`.", "", False, "", True, ex)
            ' The Finally block still runs before the exception leaves, so the client is closed or
            ' aborted either way, and info already holds the message.
            Throw ex
        Finally
            If cliente.State = ServiceModel.CommunicationState.Faulted Then cliente.Abort() Else cliente.Close()
        End Try
        If respuesta IsNot Nothing Then
            mensaje = "Fichero obtenido desde el método API `searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorQuotationID()`."
            Utilidades.AñadeLogNombreConFicheroTexto("Avant2", TipoLog.DEBUG, mensaje, $"searchQuotationsResult-Extended-{quotationID.ToString}.xml", SerializarObjeto(respuesta))
            If respuesta.code = "SUCCESS" AndAlso respuesta.Item.GetType Is GetType(RSAvant2.QuotationSearchResultsList) Then
                listaResultados = respuesta.Item
                info = respuesta.code
                exito = True
            Else
                ' With a non-SUCCESS code, a text message falls into the generic unexpected-type
                ' branch, because this method has no separate FAILURE branch.
                If respuesta.Item.GetType Is GetType(RSAvant2.QuotationSearchResultsList) Then
                    info = respuesta.code
                Else
                    info = String.Format("{0} — {1}: {2}", respuesta.code, "La respuesta recibida es de un tipo inesperado", respuesta.Item.GetType)
                End If
            End If
            If exito Then
                listaPresupuestosAvant = If(listaResultados.quotation, Array.Empty(Of QuotationSummary)).ToList()
                Debug.WriteLine(listaPresupuestosAvant.Count)
                ' Only the first quotation returned is kept. An empty result gives Nothing while
                ' exito stays True, so callers must test both.
                presupuesto = listaPresupuestosAvant.FirstOrDefault()
            End If
        End If

        Utilidades.AñadeLogNombre("Avant2", TipoLog.DEBUG, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorQuotationID()`.")
        Return presupuesto
    End Function

    ''' <summary>
    ''' Looks up one quotation by policy number with a fixed state filter of "1". The start date is
    ''' optional and, as in the ID lookup, service exceptions are rethrown.
    ''' </summary>
    Public Shared Function SolicitarBusquedaPresupuestoUnicoPorNumeroPoliza(numeroPoliza As String, fechaDesde As DateTime, Optional busquedaExtendida As Boolean = True, Optional ByRef info As String = "", Optional ByRef exito As Boolean = False) As bdGestionSeltefen.RSAvant2.QuotationSummary
        Utilidades.AñadeLogNombre("Avant2", TipoLog.DEBUG, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorNumeroPoliza()`.")
        Dim presupuesto As bdGestionSeltefen.RSAvant2.QuotationSummary = Nothing
        Dim quotationstateId As String = "1"
        busquedaExtendida = True
        exito = False
        info = ""
        '--- Nueva llamada con API WCF
        Dim cliente As New RSAvant2.AvantIntegration2_72Client
        cliente.Endpoint.Behaviors.Add(New tsl5.HttpUserAgentEndpointBehavior(String.Format("Servicio Gestión Seltefen {0}", Reflection.Assembly.GetExecutingAssembly.GetName.Version)))
        Dim req As New searchQuotationsRequest
        req.authentication = New Authentication
        req.authentication.key = contraseña
        req.authentication.user = usuario
        req.extended = busquedaExtendida
        req.extendedSpecified = True
        req.filter = New QuotationSearchFilter
        ' policyNumber is a reference type, so it is serialized whenever it is non-null and needs
        ' no Specified flag.
        req.filter.policyNumber = numeroPoliza
        req.filter.stateId = quotationstateId
        req.filter.stateIdSpecified = True
        ' DateTime.MinValue serves as "no start date": any value on that day leaves fromIssueDate
        ' out of the request, so the search covers all issue dates.
        If fechaDesde.Date <> Date.MinValue.Date Then
            req.filter.fromIssueDate = fechaDesde
            req.filter.fromIssueDateSpecified = True
        End If
        Dim respuesta As RSAvant2.searchQuotationsResponse = Nothing
        Dim listaResultados As RSAvant2.QuotationSearchResultsList = Nothing
        Dim listaPresupuestosAvant As List(Of bdGestionSeltefen.RSAvant2.QuotationSummary) = Nothing
        Dim mensaje As String = "Fichero generado para enviar al método API `searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorNumeroPoliza()`."
        Dim autenticacion As Authentication = req.authentication
        req.authentication = Nothing
        ' numeroPoliza must not be Nothing, because Trim is called on it to build the log file
        ' name. Trimming keeps surrounding spaces out of the name.
        Utilidades.AñadeLogNombreConFicheroTexto("Avant2", TipoLog.DEBUG, mensaje, $"searchQuotationsRequest-Extended-{numeroPoliza.Trim}.xml", SerializarObjeto(req))
        req.authentication = autenticacion
        Try
            respuesta = cliente.searchQuotations(req)
        Catch ex As Exception
            info = ex.Message
            Utilidades.AñadeLogNombre("Avant2", TipoLog.EXCEPCION, "Excepción al llamar al método `cliente.searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorNumeroPoliza()`.", "", False, "", True, ex)
            Throw ex
        Finally
            If cliente.State = ServiceModel.CommunicationState.Faulted Then cliente.Abort() Else cliente.Close()
        End Try
        If respuesta IsNot Nothing Then
            mensaje = "Fichero obtenido desde el método API `searchQuotations` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha()`."
            Utilidades.AñadeLogNombreConFicheroTexto("Avant2", TipoLog.DEBUG, mensaje, $"searchQuotationsResult-Extended-{numeroPoliza.Trim}.xml", SerializarObjeto(respuesta))
            If respuesta.code = "SUCCESS" AndAlso respuesta.Item.GetType Is GetType(RSAvant2.QuotationSearchResultsList) Then
                listaResultados = respuesta.Item
                info = respuesta.code
                exito = True
            Else
                If respuesta.Item.GetType Is GetType(RSAvant2.QuotationSearchResultsList) Then
                    info = respuesta.code
                Else
                    info = String.Format("{0} — {1}: {2}", respuesta.code, "La respuesta recibida es de un tipo inesperado", respuesta.Item.GetType)
                End If
            End If
            If exito Then
                listaPresupuestosAvant = If(listaResultados.quotation, Array.Empty(Of QuotationSummary)).ToList()
                Debug.WriteLine(listaPresupuestosAvant.Count)
                ' As in the ID lookup, several matches reduce to the first one, and no match gives
                ' Nothing alongside exito True.
                presupuesto = listaPresupuestosAvant.FirstOrDefault()
            End If
        End If

        Utilidades.AñadeLogNombre("Avant2", TipoLog.DEBUG, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorNumeroPoliza()`.")
        Return presupuesto
    End Function

#End Region

#Region "➗ExportacionDatos"
    ''' <summary>
    ''' Requests the policy export from the start of fechaDesde's day and returns it as text. Unlike
    ''' the ID export, it writes no request or response files and no start or end log lines.
    ''' </summary>
    Public Shared Function SolicitarExportacionDatosPolizasPorFecha(fechaDesde As DateTime, Optional ByRef info As String = "", Optional ByRef exito As Boolean = False) As String
        Dim contenidoFichero As String = ""

        exito = False
        '--- Nueva llamada con API WCF
        Dim cliente As New RSAvant2.AvantIntegration2_72Client
        cliente.Endpoint.Behaviors.Add(New tsl5.HttpUserAgentEndpointBehavior(String.Format("Servicio Gestión Seltefen {0}", Reflection.Assembly.GetExecutingAssembly.GetName.Version)))
        Dim req As New exportPoliciesDataRequest
        req.authentication = New Authentication
        req.authentication.key = contraseña
        req.authentication.user = usuario
        ' .Date drops the time of day, so a value of 15:30 on some day asks for data from 00:00 of
        ' that day.
        req.fromDate = fechaDesde.Date
        req.toDate = Date.Now
        req.fromDateSpecified = True

        Dim respuesta As RSAvant2.exportPoliciesDataResponse = Nothing
        Try
            respuesta = cliente.exportPoliciesData(req)
        Catch ex As Exception
            info = ex.Message
            Utilidades.AñadeLogNombre("Avant2", TipoLog.EXCEPCION, "Excepción al llamar al método `cliente.exportPoliciesData` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarExportacionDatosPolizasPorFecha()`.", "", False, "", True, ex)
        Finally
            If cliente.State = ServiceModel.CommunicationState.Faulted Then cliente.Abort() Else cliente.Close()
        End Try
        ' When the call threw, respuesta stays Nothing, and the method returns an empty string
        ' with exito False and info holding the exception message.
        If respuesta IsNot Nothing Then
            ' A byte payload is the exported file and is decoded as UTF-8. A String payload is a
            ' service message that is passed on through info.
            If respuesta.Item.GetType Is GetType(System.Byte()) Then
                info = respuesta.code
                contenidoFichero = ConvertirDesdeArrayBytesHastaCadenaUTF8(respuesta.Item)
            ElseIf respuesta.Item.GetType Is GetType(String) Then
                info = String.Format("{0} — {1}", respuesta.code, respuesta.Item)
            Else
                info = String.Format("{0} — {1}: {2}", respuesta.code, "La respuesta recibida es de un tipo inesperado", respuesta.Item.GetType)
            End If
            ' exito is decided separately from the content. A byte payload with a code other than
            ' SUCCESS still returns its decoded text but leaves exito False.
            If respuesta.code = "SUCCESS" AndAlso respuesta.Item.GetType Is GetType(Byte()) Then
                exito = True
            Else
                exito = False
            End If
        End If

        Return contenidoFichero
    End Function

    ''' <summary>
    ''' Exports the data of a single quotation, selected by quotationId instead of dates, and
    ''' returns the file decoded as UTF-8. The request and response are logged to files named with
    ''' the ID.
    ''' </summary>
    Public Shared Function SolicitarExportacionDatosPolizaPorID(id As Integer, Optional ByRef info As String = "", Optional ByRef exito As Boolean = False) As String
        Utilidades.AñadeLogNombre("Avant2", TipoLog.DEBUG, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarExportacionDatosPolizaPorID()`.")
        Dim contenidoFichero As String = ""

        exito = False

        '--- Nueva llamada con API WCF
        Dim cliente As New RSAvant2.AvantIntegration2_72Client
        cliente.Endpoint.Behaviors.Add(New tsl5.HttpUserAgentEndpointBehavior(String.Format("Servicio Gestión Seltefen {0}", Reflection.Assembly.GetExecutingAssembly.GetName.Version)))

        Dim req As New exportPoliciesDataRequest
        req.authentication = New Authentication
        req.authentication.key = contraseña
        req.authentication.user = usuario
        req.quotationId = id
        ' Without this flag the XmlSerializer would leave quotationId out of the request.
        req.quotationIdSpecified = True

        Dim respuesta As RSAvant2.exportPoliciesDataResponse = Nothing
        Dim mensaje As String = "Fichero generado para enviar al método API `exportPoliciesData` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarExportacionDatosPolizaPorID()`."
        Dim autenticacion As Authentication = req.authentication
        req.authentication = Nothing
        Utilidades.AñadeLogNombreConFicheroTexto("Avant2", TipoLog.DEBUG, mensaje, $"exportPoliciesDataRequest-{id.ToString}.xml", SerializarObjeto(req))
        req.authentication = autenticacion
        Try
            respuesta = cliente.exportPoliciesData(req)
        Catch ex As Exception
            info = ex.Message
            Utilidades.AñadeLogNombre("Avant2", TipoLog.EXCEPCION, "Excepción al llamar al método `cliente.exportPoliciesData` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarExportacionDatosPolizaPorID()`.", "", False, "", True, ex)
        Finally
            If cliente.State = ServiceModel.CommunicationState.Faulted Then cliente.Abort() Else cliente.Close()
        End Try
        If respuesta IsNot Nothing Then
            mensaje = "Fichero obtenido desde el método API `exportPoliciesData` en `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarExportacionDatosPolizaPorID()`."
            Utilidades.AñadeLogNombreConFicheroTexto("Avant2", TipoLog.DEBUG, mensaje, $"exportPoliciesDataResult-{id.ToString}.xml", SerializarObjeto(respuesta))
            ' Payload handling matches the date export: bytes become the returned text, a String
            ' becomes part of info, and exito needs SUCCESS plus bytes.
            If respuesta.Item.GetType Is GetType(System.Byte()) Then
                info = respuesta.code
                contenidoFichero = ConvertirDesdeArrayBytesHastaCadenaUTF8(respuesta.Item)
            ElseIf respuesta.Item.GetType Is GetType(String) Then
                info = String.Format("{0} — {1}", respuesta.code, respuesta.Item)
            Else
                info = String.Format("{0} — {1}: {2}", respuesta.code, "La respuesta recibida es de un tipo inesperado", respuesta.Item.GetType)
            End If
            If respuesta.code = "SUCCESS" AndAlso respuesta.Item.GetType Is GetType(Byte()) Then
                exito = True
            Else
                exito = False
            End If
        End If

        Utilidades.AñadeLogNombre("Avant2", TipoLog.DEBUG, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.SolicitarExportacionDatosPolizaPorID()`.")
        ' An empty string is returned whenever no byte payload arrived, including when the call
        ' threw.
        Return contenidoFichero
    End Function

#End Region
End Class
