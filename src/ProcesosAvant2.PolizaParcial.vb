' Builds a new partial policy from a quotation payload and stores it with its holder, company,
' branch, agent and insurer documents. One method drives the flow. It fills the policy from the
' extended policy data and resolves company, branch and agent through helper lookups. It then
' reuses or creates the holder entity by tax id, links holder and policy, and attaches the
' serialized payload and any documents the insurer's API returns. Saves happen at several points,
' so a failure late in the method leaves the earlier steps stored. It ends by queuing notification
' email records, with an extra one when the fallback agent was used.
Partial Public Class ProcesosAvant2

    ' EL USUARIO QUE SE UTILIZA COMO REFERENCIA EN ESTA CLASE ES EL DE AVANT2.


#Region "Gestionar las nuevas incorporaciones de pólizas."

    ''' <summary>
    ''' Crea una póliza parcial a partir de los datos mínimos obtenidos de "Code". En esta póliza posteriormente
    ''' se adjuntarán más datos, si están disponibles.
    ''' </summary>
    Public Shared Function CrearPolizaParcial(ByVal bd As bdGestionSeltefen.gestionseltefenEntities, ByVal Datos As bdGestionSeltefen.CodeoscopicV5, ByVal idTipoDocumento As Integer) As bdGestionSeltefen.polizassg

        Try
            bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.INFORMACION_BUENA, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaParcial()`.", "", False, "", False, Nothing)

            ' The expiry date is the effect date plus one year minus one day, so a policy starting
            ' on day 15 of a month expires on day 14 of that month a year later. The collection
            ' type comes only from the first issuance's installment.
            Dim PolizaNueva As New bdGestionSeltefen.polizassg With {
                .idDuracion = bd.enumeraciones.First(Function(x) x.Codigo = "DUR.A").idEnumeracion,
                .FechaAceptacionPresupuesto = Now,
                .IBAN = "~~",
                .FechaAlta = DateTime.Now,
                .FechaModificacion = DateTime.Now,
                .FechaEnvioCompania = .FechaAlta,
                .FechaEfecto = Datos.DatosPolizaExtendidos.effectDate,
                .FechaVencimiento = Datos.DatosPolizaExtendidos.effectDate.AddYears(1).AddDays(-1),
                .idTipoCobro = ObtenerTipoCobroAvant(bd, Datos.DatosPolizaExtendidos.issuances.First().installment),
                .Coberturas = $"{Datos.DatosPoliza.issuedCompanyName} {Datos.DatosPoliza.riskSummary}"
            }

            ' The interpolation always puts a space between the two parts, so when both are empty
            ' the result is a single space, which this whitespace check still catches.
            If String.IsNullOrWhiteSpace(PolizaNueva.Coberturas) Then PolizaNueva.Coberturas = "No informado"

            ' The number is taken from the first issuance, trimmed and uppercased before it is
            ' used for the company lookup. It is reworked further once company and branch are
            ' known.
            PolizaNueva.NumeroPoliza = Datos.DatosPolizaExtendidos.issuances.First.policyNumber.Trim.ToUpper
            PolizaNueva.BienesAsegurados = Datos.DatosPoliza.riskSummary
            PolizaNueva.idMultitarificador = Datos.DatosPoliza.quotationId

            PolizaNueva.idOrigenPresupuesto = 5

            ' 12/06/2024. COMPAÑÍA:
            ' SI VIENE MÁS DE UNA COMPAÑÍA DEBERÍA DE VENIR INDICADO EN LA ETIQUETA issuedCompanyName. AQUÍ, SÍ.
            Dim NombreCompania As String = ""

            If Not String.IsNullOrWhiteSpace(Datos.DatosPoliza.issuedCompanyName) Then
                NombreCompania = Datos.DatosPoliza.issuedCompanyName
            Else
                ' Used only when the payload names no issuing company; the first issuance's
                ' company value is turned into text and used instead.
                NombreCompania = Datos.DatosPoliza.issuances.FirstOrDefault.company.ToString
            End If

            ' Company and branch must be resolved before the number is adjusted, because the
            ' adjustment takes both as input.
            Dim Compania As bdGestionSeltefen.companias = ObtenerCompania(bd, NombreCompania, PolizaNueva.NumeroPoliza, Datos.DatosPoliza.product)
            Dim Ramo As bdGestionSeltefen.ramos = ObtenerRamo(bd, Datos.DatosPoliza.product)

            PolizaNueva.companias = Compania
            PolizaNueva.ramos = Ramo

            ' The adjusted number is uppercased again, so the stored number stays uppercase
            ' whatever the helper returns.
            PolizaNueva.NumeroPoliza = ApañarNúmeroPóliza(Compania, Ramo, PolizaNueva.NumeroPoliza).ToUpper

            ' 28/01/2022.
            Dim Agente As bdGestionSeltefen.agentes = Nothing
            Dim Subagente As bdGestionSeltefen.subagentes = Nothing

            Dim CodigoAgente As String = ""
            CodigoAgente = Datos.DatosPolizaExtendidos.user
            Dim CodigoSubagente As String = ""

            ' Agent and subagent start as Nothing and are read back after this call; if no agent
            ' comes back, the fallback below applies. The quotation id must have a value, because
            ' .Value is read on the nullable field.
            ObtenerAgente(bd, CodigoAgente, CodigoSubagente, PolizaNueva.idMultitarificador.Value, Agente, Subagente)

            PolizaNueva.agentes = Agente
            PolizaNueva.subagentes = Subagente

            Dim SeHaAsignadoAgentePorPredeterminado As Boolean = False

            ' The fallback agent is looked up and set on the policy, an alert is sent, and the
            ' flag makes sure a second notification email is queued at the end.
            If Agente Is Nothing Then
                Agente = (From a In bd.agentes Where a.Codigo = "3").FirstOrDefault
                PolizaNueva.agentes = Agente

                tsl5.Utilidades.EnviarNotificacionSlack(
                    $"Avant2. AVISO: importación al agente 3.{vbCrLf}No se pudo obtener información del usuario que realizó el alta. Se ha incorporado al agente 3.{vbCrLf}Nº de póliza: `{PolizaNueva.NumeroPoliza}`", "", "#seltefen", "CrearPolizaParcial")

                SeHaAsignadoAgentePorPredeterminado = True
            End If

            Dim NifTomador As String = Datos.DatosPolizaExtendidos.holder.identification

            ' PROCESAR TOMADOR:
            Dim EsEntidadNueva As Boolean = False

            ' An existing entity with the same tax id is reused; otherwise a new one is processed
            ' and filled from the holder data.
            Dim Tomador As bdGestionSeltefen.entidades = (From a In bd.entidades Where a.CIF = NifTomador).FirstOrDefault

            If Tomador Is Nothing Then
                Tomador = New bdGestionSeltefen.entidades
                EsEntidadNueva = True
            End If

            Dim DatosTomador As bdGestionSeltefen.RSAvant2.PersonSummary = Datos.DatosPolizaExtendidos.holder

            Tomador = ProcesarEntidad(bd, Tomador, DatosTomador)
            Dim DireccionPostalEntidad As bdGestionSeltefen.direcciones = ProcesarDireccionPostal(bd, Tomador, "tomador", DatosTomador, PolizaNueva, Datos.DatosPoliza.quotationId, PolizaNueva.NumeroPoliza)
            ' The address is kept only if it exists and passes the sufficiency check. Otherwise
            ' the holder's postal address is cleared, even on a reused entity that already had
            ' one.
            If DireccionPostalEntidad IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(DireccionPostalEntidad) Then
                Tomador.direcciones1 = DireccionPostalEntidad
            Else
                Tomador.direcciones1 = Nothing
            End If

            ' The holder and its address are stored before the holder–policy link is built.
            bd.SaveChanges()

            ' PROCESAR RELACIÓN ENTIDAD >< PÓLIZA:
            Dim EntidadPoliza As New bdGestionSeltefen.entidadespolizas

            EntidadPoliza.polizassg = PolizaNueva
            EntidadPoliza.entidades = Tomador
            EntidadPoliza.EsTomador = True
            ' The holder is always recorded as both policy holder and payer.
            EntidadPoliza.EsPagador = True

            EntidadPoliza.Telefono1 = DatosTomador.mainPhone
            EntidadPoliza.Telefono2 = DatosTomador.otherPhone
            EntidadPoliza.Email = DatosTomador.email

            If DireccionPostalEntidad IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(DireccionPostalEntidad) Then
                EntidadPoliza.direcciones = DireccionPostalEntidad
            Else
                EntidadPoliza.idDireccion = Nothing
            End If

            ' SI FALTAN DATOS DE CONTACTO DEL TOMADOR, SE RECUPERAN LOS DE LA ENTIDAD REGISTRADA PREVIAMENTE.
            If String.IsNullOrWhiteSpace(EntidadPoliza.Telefono1) OrElse String.IsNullOrWhiteSpace(EntidadPoliza.Email) Then
                Dim EntidadTomadorRegistradaPreviamente As bdGestionSeltefen.entidades = (From a In bd.entidades Where a.CIF = NifTomador).FirstOrDefault
                If EntidadTomadorRegistradaPreviamente IsNot Nothing Then
                    If String.IsNullOrWhiteSpace(EntidadPoliza.Telefono1) AndAlso Not String.IsNullOrWhiteSpace(EntidadTomadorRegistradaPreviamente.Telefono1) Then
                        EntidadPoliza.Telefono1 = EntidadTomadorRegistradaPreviamente.Telefono1
                    End If
                    If String.IsNullOrWhiteSpace(EntidadPoliza.Telefono2) AndAlso Not String.IsNullOrWhiteSpace(EntidadTomadorRegistradaPreviamente.Telefono2) Then
                        EntidadPoliza.Telefono2 = EntidadTomadorRegistradaPreviamente.Telefono2
                    End If
                    If String.IsNullOrWhiteSpace(EntidadPoliza.Email) AndAlso Not String.IsNullOrWhiteSpace(EntidadTomadorRegistradaPreviamente.Email) Then
                        EntidadPoliza.Email = EntidadTomadorRegistradaPreviamente.Email
                    End If
                End If
            End If

            bd.AddToentidadespolizas(EntidadPoliza)
            bd.SaveChanges()

            ' The payment type is computed only after the holder link has been saved, so the
            ' helper sees the policy with its relations.
            PolizaNueva.idTipoPago = ObtenerTipoPago(bd, PolizaNueva)

            ' The policy may already have been stored through the holder link. It is added
            ' explicitly only when no row with its id exists, which avoids adding it twice.
            If (From a In bd.polizassg Where a.idPoliza = PolizaNueva.idPoliza).Count = 0 Then
                bd.polizassg.AddObject(PolizaNueva)
            End If

            bd.SaveChanges()

            Console.WriteLine(PolizaNueva.idPoliza)

            ' The whole input payload is serialized and stored as UTF-16 bytes, because
            ' Encoding.Unicode is used. It is attached to the policy as a budget-type file.
            Dim DocumentoXML As String = tsl5.Utilidades.Serializar(Datos)
            Dim NuevoFichero As New bdGestionSeltefen.ficheros With {
                .idTipo = bd.enumeraciones.First(Function(x) x.Codigo = "TIPFIC.PRESUPUESTO").idEnumeracion,
                .NombreFichero = "avant2.xml",
                .Fichero = System.Text.Encoding.Unicode.GetBytes(DocumentoXML),
                .Descripcion = "Documentos XML de Avant2"}

            PolizaNueva.ficheros = NuevoFichero

            Dim respuestaAPI As String = ""
            Dim respuestaAPIok As Boolean = False
            Dim ListaDocumentos As Queue(Of Documento)

            Try
                ListaDocumentos = SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza(PolizaNueva.NumeroPoliza, respuestaAPI, respuestaAPIok)
            Catch ex As Exception
                bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.EXCEPCION,
                "Excepción al llamar al método `SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza()` en `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaParcial()`.", "", False, "", True, ex)
                ' The failure is logged and rethrown, which ends the method. The entity, link and
                ' policy saved above stay saved.
                Throw New Exception(ex.Message, ex)
            End Try

            Dim Fichero = Nothing
            ' The document type id is looked up once, outside the loop, and shared by every
            ' attached file.
            Dim TipoDocumento As Integer = (From x In bd.enumeraciones Where x.Codigo = "TIPFIC.DOCPOL").First.idEnumeracion

            ' Each returned document becomes a file plus a policy document. A failure on one
            ' document is logged and the loop moves on to the next.
            For Each DocumentoAseguradora As Documento In ListaDocumentos
                Try
                    Fichero = New bdGestionSeltefen.ficheros
                    Fichero.Descripcion = "Documento Avant2"
                    Fichero.Fecha = DateTime.Now
                    Fichero.idTipo = TipoDocumento
                    Fichero.Fichero = DocumentoAseguradora.contenido
                    Fichero.NombreFichero = DocumentoAseguradora.nombre
                    ' The file points to the policy by id, which is available because the policy
                    ' was saved earlier.
                    Fichero.idAplicacion = PolizaNueva.idPoliza

                    Dim NuevoDocumento As New bdGestionSeltefen.documentospolizassg
                    NuevoDocumento.Descripcion = "OTROS"
                    NuevoDocumento.ficheros = Fichero
                    NuevoDocumento.FechaComprobacion = DateTime.Now
                    NuevoDocumento.Fecha = DateTime.Now

                    Dim IdRamoPoliza As Integer = bd.ramos.FirstOrDefault(Function(a) a.idRamo = PolizaNueva.idRamo).idRamo
                    ' The idTipoDocumento parameter is used only here: together with the policy's
                    ' branch, it picks the first matching document-to-request record, or Nothing.
                    NuevoDocumento.documentosasolicitar = bd.documentosasolicitar.Where(Function(a) a.idRamo = IdRamoPoliza And a.idTipo = idTipoDocumento).FirstOrDefault
                    PolizaNueva.documentospolizassg.Add(NuevoDocumento)
                Catch ex As Exception
                    bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.EXCEPCION,
                    "Excepción al intentar iterar la lista de documentos de la póliza en `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaParcial()`.", "Es posible que no exista ningún documento.", False, "", True, ex)
                End Try
            Next

            ' Runs after the insurer documents are attached, so it works on the policy with its
            ' full document list.
            bdGestionSeltefen.documentospolizassg.GeneraDocumentosASolicitar(bd, PolizaNueva, Nothing)

            ' Commits the payload file, the insurer documents and anything the document generation
            ' added.
            bd.GuardarCambios()

            bdGestionSeltefen.Utilidades.GenerarRegistroCorreoAvant2IncorporacionParcial(bd, PolizaNueva, Datos.DatosPoliza.quotationId)

            If SeHaAsignadoAgentePorPredeterminado Then
                ' A second email record is queued only when the fallback agent was assigned. It
                ' receives the subagent code, which is still the empty string it was initialised
                ' to.
                bdGestionSeltefen.Utilidades.GenerarRegistroCorreoAvant2Agente3(bd, PolizaNueva, Datos.DatosPoliza.quotationId, CodigoSubagente)
            End If

            bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.INFORMACION_BUENA, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaParcial()`.", "", False, "", False, Nothing)

            Return PolizaNueva
        Catch ex As Exception
            ' Any failure is rethrown with the same message, and the original exception is kept as
            ' the inner exception.
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

#End Region


End Class
