' Ejemplo de la biblioteca: importa a la base de datos de gestión las pólizas emitidas en Avant2 entre
' dos fechas. Uso: ImportarPolizas <desde> [<hasta>]  (fechas aaaa-mm-dd)
Imports AccesoAvant
Imports bdGestionSeltefen
Imports ProcesosEIAC_V5

Module Program

    Function Main(args As String()) As Integer
        Dim desde As Date = Date.Parse(args(0))
        ' Adding a day makes hasta inclusive: a hasta of day D becomes the midnight that starts
        ' D+1, so quotations issued at any time on D are found; with no second argument the search
        ' runs up to now.
        Dim hasta As Date = If(args.Length > 1, Date.Parse(args(1)).AddDays(1), Now)
        Dim info As String = "", exito As Boolean = False
        ' info and exito are read back after each call; only a failed search ends the run, with
        ' exit code 1.
        Dim presupuestos = ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha(desde, hasta, False, True, info, exito)
        If Not exito Then
            Console.WriteLine($"Búsqueda de presupuestos: {info}")
            Return 1
        End If
        For Each presupuesto In presupuestos
            Dim extendido = ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorQuotationID(presupuesto.quotationId, presupuesto.issueDate, True, info, exito)
            Dim eiac As String = ProcesosAvant2.SolicitarExportacionDatosPolizaPorID(presupuesto.quotationId, info, exito)
            If Not exito Then
                Console.WriteLine($"Presupuesto {presupuesto.quotationId}: {info}")
                Continue For
            End If
            Dim datos As New CodeoscopicV5 With {
                .DatosPoliza = presupuesto,
                .DatosPolizaExtendidos = extendido,
                .DatosPolizaAdditionalInformation = New DatosAdicionales With {.userCode = extendido.user},
                .DatosEIAC = ProcesosAvant2.XmlDeserializeFromString(ProcesosAvant2.EliminarNamespacesCodeoscopic(eiac), GetType(EIAC))}
            ' First throws when no issuance is active, which stops the whole run rather than
            ' skipping this quotation.
            Dim numero As String = extendido.issuances.First(Function(x) x.isActive).policyNumber
            ' A new context per quotation keeps each policy's tracked changes apart and releases
            ' the connection after it.
            Using bd As New gestionseltefenEntities
                Dim tipoDocumento As Integer = bd.enumeraciones.First(Function(x) x.Codigo = "TIPFIC.DOCPOL").idEnumeracion
                Dim poliza = ProcesosAvant2.CrearPolizaCompleta(bd, numero, numero, datos, tipoDocumento, Nothing, XDocument.Parse(ProcesosAvant2.SerializarObjeto(extendido)))
                Console.WriteLine($"Póliza {poliza.NumeroPoliza}: idPoliza {poliza.idPoliza}, {poliza.documentospolizassg.Count} documentos")
            End Using
        Next
        ' Quotations skipped above still give exit code 0.
        Return 0
    End Function

End Module
