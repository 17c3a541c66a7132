' Builds a new insurance policy from an Avant2 quotation and its EIAC counterpart, and stores it
' through the shared `bd` context together with its parties, files and documents. Company, branch,
' agent, IBAN, dates and payment types are resolved first. Then the policy holder is matched by
' identification, and for car and motorbike products so are the owner and the habitual and
' occasional drivers. Each person gets a linking `entidadespolizas` row, and the insured goods are
' described per product family. `bd.SaveChanges` runs several times along the way, so later steps
' can rely on the policy already having its database id. After the policy is saved, the serialized
' payload and the documents fetched from the insurer by policy number are attached, and pending
' document requests are generated before a final save.
Imports System.Data.Entity

Imports System.Data.Objects
Imports System.Type
Imports System.Text
Imports System.Linq
Imports System.Diagnostics
Imports bdGestionSeltefen
Imports System.Net.Mail
Imports System.Security
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.Objects.SqlClient
Imports tsl5
Imports tsl5.Extensiones
Imports ProcesosEIAC_V5
Imports tsWPF
Imports System.ServiceModel


Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml.Linq

Partial Public Class ProcesosAvant2

    ''' <summary>
    ''' Creates and saves the policy and returns it. `numPoliza` is stored uppercased and is also
    ''' the key used to fetch insurer documents. `NumPolizaOriginal` only appears in notifications
    ''' and logs. `idTipoDocumento` selects which `documentosasolicitar` row each fetched document
    ''' is tied to. Of the two optional XML documents, only `x3PolizaExtendidaAvant2` is read, and
    ''' only for home products. Any exception is rethrown with the policy number prefixed.
    ''' </summary>
    Public Shared Function CrearPolizaCompleta(ByVal bd As gestionseltefenEntities, ByVal numPoliza As String, ByVal NumPolizaOriginal As String, ByVal Datos As CodeoscopicV5, ByVal idTipoDocumento As Integer _
                             , Optional ByVal x1PolizaAvant2 As XDocument = Nothing _
                             , Optional ByVal x3PolizaExtendidaAvant2 As XDocument = Nothing _
                             ) As polizassg
        Try

            Dim familiasAConsiderar() As String = {"Autos", "Motos", "Hogar", "Decesos"}
            Dim familiasQueDeseoInvestigar As String() = {"Hogar", "Decesos"}

            ' The debug output fires only when the product is one of `familiasQueDeseoInvestigar`;
            ' it has no effect on the policy that is built.
            If familiasQueDeseoInvestigar.Contains(Datos.DatosPoliza.product) Then
                Debug.WriteLine(Datos.DatosPoliza.product)
            End If


            bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.INFORMACION_BUENA, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaCompleta()`.", "", False, "", False, Nothing)

            Dim Poliza As polizassg

            'Variables con información de la póliza.
            Dim IdPolizaAvant As String = Datos.DatosPoliza.polizaId
            Dim IdPresupuesto As String = Datos.DatosPoliza.quotationId
            Dim IdEmpleadoAvant As String = Datos.DatosPolizaAdditionalInformation.userCode
            Dim TomadorIdentificacion As String

            ' Takes the first issuance marked active. Its `company` and `modality` later become
            ' the coverage text.
            Dim SumarioEmision As RSAvant2.IssuanceSummary = (From x In Datos.DatosPolizaExtendidos.issuances
                                                              Where x.isActive = True).FirstOrDefault

            ' The first EIAC object is the source of payment data, dates, payment fraction, holder
            ' identification and risk descriptions for the rest of the method.
            Dim TipoPoliza As ProcesosEIAC_V5.tipo_poliza = Datos.DatosEIAC.Objetos.Items(0)
            Poliza = New polizassg
            Poliza.FechaAceptacionPresupuesto = Now
            ' `First` needs an enumeration row with code "DUR.A" to exist. If it is missing, the
            ' exception is wrapped by the outer catch and the policy is not created.
            Poliza.idDuracion = (From x In bd.enumeraciones
                                 Where x.Codigo = "DUR.A").First.idEnumeracion
            Dim compania As companias = Nothing
            ' The company is resolved from the issuing company name, the policy number and the
            ' product together, and the branch from the product alone.
            compania = ObtenerCompania(bd, Datos.DatosPoliza.issuedCompanyName, numPoliza, Datos.DatosPoliza.product)
            Dim ramo As ramos = ObtenerRamo(bd, Datos.DatosPoliza.product)
            Poliza.companias = compania
            Poliza.ramos = ramo
            Poliza.NumeroPoliza = numPoliza.ToUpper

            Dim agente As agentes = Nothing
            Dim subagente As subagentes = Nothing
            Dim usuario As String = ""
            usuario = Datos.DatosPolizaExtendidos.user

            Dim cod_agente As String = ""
            ' The agent code is the `ValorSubdato` of the EIAC extra datum whose `IdDato` matches
            ' "agente" regardless of case. It stays an empty string when that datum is absent.
            Dim otro As ProcesosEIAC_V5.n_tipo_otrodatoDato = TipoPoliza.OtrosDatos.FirstOrDefault(Function(x) x.IdDato.ToLower = "agente")
            If otro IsNot Nothing Then
                cod_agente = otro.ValorSubdato
            End If

            ' `ObtenerAgente` receives both the Avant2 user and the EIAC agent code, and hands
            ' back the agent and subagent through its last two arguments. Those are then assigned
            ' to the policy.
            ObtenerAgente(bd, usuario, cod_agente, Datos.DatosPolizaExtendidos.quotationId, agente, subagente)
            Poliza.agentes = agente
            Poliza.subagentes = subagente


            ' Agent code "3" is the assignment used when the user behind the EIAC upload could not
            ' be identified. A channel notification goes out now, and a mail record is queued
            ' after the final save further down.
            If agente.Codigo = "3" Then
                tsl5.Utilidades.EnviarNotificacionSlack("Avant2. AVISO: importación al agente 3." & vbCrLf & "No se pudo obtener información del usuario que realizó el alta del documento EIAC. Se ha incorporado al agente 3." & vbCrLf & "Nº de póliza: `" & numPoliza & "`", "", "#seltefen", "CrearPolizaCompleta")
            End If

            Dim ibanCorrecto As Boolean = False
            ' The IBAN is only read when both `GestionCobro` and `DatosFormaPago` are present.
            ' Otherwise the problem is notified and logged as an error, and `Poliza.IBAN` is left
            ' unset for the validation below.
            If Not TipoPoliza.GestionCobro Is Nothing AndAlso Not TipoPoliza.GestionCobro.DatosFormaPago Is Nothing Then
                Poliza.IBAN = TipoPoliza.GestionCobro.DatosFormaPago.Item.Iban
            Else
                NotificarProblemaSeltefenSegunRamo("Avant2: No ha llegado el IBAN", "Avant2: No ha llegado el IBAN en la poliza nº " & NumPolizaOriginal & " con número de presupuesto en Avant2 " & Datos.DatosPolizaExtendidos.quotationId, Poliza)
                Dim pTitle As String = "No está llegando el objeto ""DatosFormaPago"""
                Dim sbDescription As New System.Text.StringBuilder
                sbDescription.AppendFormat("No está llegando el objeto ""DatosFormaPago"" en la respuesta que nos ha enviado Avant2, cuando debería venir. Por lo tanto, no tenemos acceso al IBAN en `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaCompleta()`.{0}Nº de póliza original: `{1}`", vbCrLf, NumPolizaOriginal)
                ' The quotation id is appended to the log description only when it is positive, so
                ' a zero id does not clutter the message.
                If Datos IsNot Nothing AndAlso Datos.DatosPolizaExtendidos IsNot Nothing AndAlso Datos.DatosPolizaExtendidos.quotationId > 0 Then
                    sbDescription.AppendFormat("{0}QuotationID: `{1}`", vbCrLf, Datos.DatosPolizaExtendidos.quotationId)
                End If
                bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.ERROR, pTitle, sbDescription.ToString, False, "", True, Nothing)
            End If
            ' Only IBANs starting with "ES" (checked case-insensitively) are kept, and
            ' `NothingAVacio` turns a missing IBAN into an empty string so `ToUpper` cannot fail.
            ' A Spanish IBAN has 24 characters. A longer value is cut to its first 24 and then
            ' validated, so a 26-character entry with two trailing extra characters keeps its
            ' valid prefix. A shorter value is discarded, and an exact 24-character value is
            ' validated as is. Whatever fails validation ends as Nothing.
            If Poliza.IBAN.NothingAVacio.ToUpper.StartsWith("ES") Then
                If Poliza.IBAN.Length > 24 Then
                    Dim ibanEntero As String = Poliza.IBAN.Substring(0, 24)
                    If Bancos.Genericas.IBANCorrecto(ibanEntero) Then
                        Poliza.IBAN = ibanEntero
                        ibanCorrecto = True
                    Else
                        Poliza.IBAN = Nothing
                    End If
                ElseIf Poliza.IBAN.Length < 24 Then
                    Poliza.IBAN = Nothing
                Else
                    If Bancos.Genericas.IBANCorrecto(Poliza.IBAN) Then
                        ibanCorrecto = True
                    Else
                        Poliza.IBAN = Nothing
                    End If
                End If
            Else
                Poliza.IBAN = Nothing
            End If

            ' This fires whenever the IBAN did not pass validation, including when it never
            ' arrived. A missing IBAN therefore produces both the "not received" notification
            ' above and this "not valid" one.
            If Not ibanCorrecto OrElse Poliza.IBAN = Nothing Then
                NotificarProblemaSeltefenSegunRamo("Avant2: Ha llegado un IBAN que no es válido.", "Avant2: Ha llegado un IBAN que no es válido en la poliza nº " & NumPolizaOriginal & ", con número de presupuesto en Avant2 " & Datos.DatosPolizaExtendidos.quotationId & ".", Poliza)
                Dim pTitle As String = "Ha llegado un IBAN que no es válido"
                Dim sbDescription As New System.Text.StringBuilder
                sbDescription.AppendFormat("Ha llegado un IBAN que no es válido en la respuesta que nos ha enviado Avant2, en `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaCompleta()`.{0}Nº de póliza original: `{1}`{0}IBAN que ha llegado: `{2}`", vbCrLf, NumPolizaOriginal, Poliza.IBAN)
                If Datos IsNot Nothing AndAlso Datos.DatosPolizaExtendidos IsNot Nothing AndAlso Datos.DatosPolizaExtendidos.quotationId > 0 Then
                    sbDescription.AppendFormat("{0}QuotationID: `{1}`", vbCrLf, Datos.DatosPolizaExtendidos.quotationId)
                End If
                bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.ERROR, pTitle, sbDescription.ToString, False, "", True, Nothing)
            End If

            ' Registration, modification and sent-to-company dates all share the current time,
            ' while the effective and expiry dates come from the EIAC dates block.
            Poliza.FechaAlta = DateTime.Now
            Poliza.FechaModificacion = DateTime.Now
            Poliza.FechaEnvioCompania = Poliza.FechaAlta
            Poliza.FechaEfecto = TipoPoliza.Fechas.FechaEfectoInicial
            Poliza.FechaVencimiento = TipoPoliza.Fechas.FechaVencimiento


            Dim DetalleProceso As ProcesosEIAC_V5.n_tipo_detalleprocesoDetalleProceso = Datos.DatosEIAC.Cabecera.DatosProcesos.Item.DetalleProceso(0)
            ' The collection type is looked up from the EIAC payment fraction rendered as text.
            Poliza.idTipoCobro = ObtenerTipoCobroEiac(bd, TipoPoliza.FraccionPago.ToString)

            Poliza.idOrigenPresupuesto = 5 'Avant
            ' Coverage text is company plus modality. When both are empty the result is a single
            ' space, which `IsNullOrWhiteSpace` catches, so the field becomes "No informado".
            Poliza.Coberturas = SumarioEmision.company & " " & SumarioEmision.modality
            If String.IsNullOrWhiteSpace(Poliza.Coberturas) Then
                Poliza.Coberturas = "No informado"
            End If
            ' This first insured-goods value is replaced further down for every product family,
            ' depending on which branch runs.
            Poliza.BienesAsegurados = Datos.DatosPoliza.riskSummary  'Viene con todos los datos del risk.
            Poliza.idMultitarificador = Datos.DatosPolizaExtendidos.quotationId
            ' `ObtenerTipoPago` receives the policy as filled so far together with the EIAC
            ' object, so it runs after the IBAN and collection type are settled.
            Poliza.idTipoPago = ObtenerTipoPago(bd, Poliza, TipoPoliza)

            ' The holder identification comes from EIAC. A natural person and a legal person both
            ' expose `IdPersona`, and any item that is not a natural person is cast as a legal
            ' person.
            If TipoPoliza.Tomador.Item.GetType Is GetType(tipo_personafisica) Then
                Dim persFisica As tipo_personafisica = TipoPoliza.Tomador.Item
                TomadorIdentificacion = persFisica.IdPersona
            Else
                Dim persJuridica As ProcesosEIAC_V5.tipo_personajuridica = TipoPoliza.Tomador.Item
                TomadorIdentificacion = persJuridica.IdPersona
            End If

            Dim NuevaEntidadTomador As Boolean = False
            ' The holder is matched on `CIF` equal to the EIAC identification. When no row exists,
            ' a new entity is created and filled below.
            Dim entidadtomador As entidades = (From x In bd.entidades
                                               Where x.CIF = TomadorIdentificacion).FirstOrDefault
            If entidadtomador Is Nothing Then
                entidadtomador = New entidades
                NuevaEntidadTomador = True
            End If


            Dim persona As RSAvant2.PersonSummary = Datos.DatosPolizaExtendidos.holder
            ' The entity is found through EIAC data but updated from the Avant2 holder summary, so
            ' the two sources must refer to the same person.
            entidadtomador = ProcesarEntidad(bd, entidadtomador, persona)

            ' The address is attached to both the entity and the link only when
            ' `DireccionPostalContieneInformacionSuficiente` accepts it. Otherwise both are
            ' cleared.
            Dim dirTomador As direcciones = ProcesarDireccionPostal(bd, entidadtomador, "tomador", persona, Poliza _
                                                                    , Datos.DatosPoliza.quotationId, Poliza.NumeroPoliza)

            If dirTomador IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(dirTomador) Then
                entidadtomador.direcciones1 = dirTomador
            Else
                entidadtomador.direcciones1 = Nothing
            End If

            'Creamos los objetos de polizassg. entidadespolizas.
            Dim EPTomador As New entidadespolizas
            Dim EPPropietario As entidadespolizas = Nothing
            Dim EPHabitual As entidadespolizas = Nothing
            Dim EPConductorOcasional As entidadespolizas = Nothing

            ' The holder link always carries both the holder and the payer roles. Vehicle products
            ' may add owner or driver roles to it later.
            EPTomador.polizassg = Poliza
            EPTomador.entidades = entidadtomador

            EPTomador.EsTomador = True
            EPTomador.EsPagador = True

            If dirTomador IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(dirTomador) Then
                EPTomador.direcciones = dirTomador
            Else
                EPTomador.idDireccion = Nothing
            End If
            EPTomador.Telefono1 = persona.mainPhone
            EPTomador.Telefono2 = persona.otherPhone
            EPTomador.Email = persona.email

            '[#2754] Añado recuperación en entidad en BD.
            If String.IsNullOrWhiteSpace(EPTomador.Telefono1) OrElse String.IsNullOrWhiteSpace(EPTomador.Email) Then
                ' When the phone or email from Avant2 is blank, blanks are filled from the stored
                ' entity with the same `CIF`, and non-blank values are never overwritten.
                ' `Telefono2` is only back-filled inside this block. So with `Telefono1` and
                ' `Email` both present, a blank `Telefono2` stays blank even if the database has
                ' one.
                Dim ent As entidades = (From x In bd.entidades
                                        Where x.CIF = TomadorIdentificacion
                                        ).FirstOrDefault
                If ent IsNot Nothing Then
                    If String.IsNullOrWhiteSpace(EPTomador.Telefono1) AndAlso Not String.IsNullOrWhiteSpace(ent.Telefono1) Then
                        EPTomador.Telefono1 = ent.Telefono1
                    End If
                    If String.IsNullOrWhiteSpace(EPTomador.Telefono2) AndAlso Not String.IsNullOrWhiteSpace(ent.Telefono2) Then
                        EPTomador.Telefono2 = ent.Telefono2
                    End If
                    If String.IsNullOrWhiteSpace(EPTomador.Email) AndAlso Not String.IsNullOrWhiteSpace(ent.Email) Then
                        EPTomador.Email = ent.Email
                    End If
                End If
            End If
            ' Because the link references `Poliza`, adding it brings the policy into the context
            ' as well. This save therefore already inserts the policy and gives it an `idPoliza`.
            bd.AddToentidadespolizas(EPTomador)
            bd.SaveChanges()

            ' Product names are compared in lower case. "autos" and "motos" use the party logic
            ' below, "hogar" builds the address text, and every other product joins risk
            ' descriptions.
            If Datos.DatosPoliza.product.ToLower = "autos" Or Datos.DatosPoliza.product.ToLower = "motos" Then
                'Si el producto de Avant es autos o motos la familia obligatoria es de la 
                'parte de pólizas hay un agente, conductores y conductores

                Dim Propietario As RSAvant2.PersonSummary
                Dim Habitual As RSAvant2.PersonSummary
                Dim Ocasional As RSAvant2.PersonSummary

                If Datos.DatosPoliza.product.ToLower = "autos" Then
                    ' For cars the extended risk is read as a `CarSummary`, and for motorbikes as
                    ' a `MotorbikeSummary`. In both cases the insured goods become the model
                    ' followed by the plate.
                    Dim vehiculo As RSAvant2.CarSummary = Datos.DatosPolizaExtendidos.risk
                    Propietario = vehiculo.owner
                    Habitual = vehiculo.habitualDriver
                    Ocasional = vehiculo.occasionalDriver
                    Poliza.Matricula = vehiculo.plate
                    Poliza.BienesAsegurados = vehiculo.model & " " & Poliza.Matricula
                Else
                    Dim moto As RSAvant2.MotorbikeSummary = Datos.DatosPolizaExtendidos.risk
                    Propietario = moto.owner
                    Habitual = moto.habitualDriver
                    Ocasional = moto.occasionalDriver
                    Poliza.Matricula = moto.plate
                    Poliza.BienesAsegurados = moto.model & " " & Poliza.Matricula
                End If

                ' An owner who is not the holder gets their own entity and link. When the owner is
                ' the holder, only the holder link is flagged as owner and `EPPropietario` stays
                ' Nothing.
                If Propietario.identification <> TomadorIdentificacion Then
                    Dim NuevaEntidadPropietario As Boolean = False
                    Dim entidadpropietario As entidades = (From x In bd.entidades
                                                           Where x.CIF = Propietario.identification).FirstOrDefault
                    If entidadpropietario Is Nothing Then
                        entidadpropietario = New entidades
                        NuevaEntidadPropietario = True
                    End If
                    'se actualiza la info de propietario

                    entidadpropietario = ProcesarEntidad(bd, entidadpropietario, Propietario)
                    ' The owner's address is handled the same way as the holder's: it is attached
                    ' to entity and link only when it has enough information.
                    Dim dirPropietario As direcciones = ProcesarDireccionPostal(bd, entidadpropietario, "propietario", Propietario _
                                                       , Poliza, Datos.DatosPoliza.quotationId, Poliza.NumeroPoliza)
                    If dirPropietario IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(dirPropietario) Then
                        entidadpropietario.direcciones1 = dirPropietario
                    Else
                        entidadpropietario.direcciones1 = Nothing
                    End If

                    EPPropietario = New entidadespolizas
                    EPPropietario.polizassg = Poliza
                    EPPropietario.entidades = entidadpropietario

                    If dirPropietario IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(dirPropietario) Then
                        EPPropietario.direcciones = dirPropietario
                    Else
                        EPPropietario.idDireccion = Nothing
                    End If
                    EPPropietario.Telefono1 = Propietario.mainPhone
                    EPPropietario.Telefono2 = Propietario.otherPhone
                    EPPropietario.Email = Propietario.email

                    EPPropietario.EsPropietario = True
                    '[#2678] Añado recuperación en entidad en BD.
                    If String.IsNullOrWhiteSpace(EPPropietario.Telefono1) OrElse String.IsNullOrWhiteSpace(EPPropietario.Email) Then
                        Dim entdatosbd As entidades = (From x In bd.entidades
                                                       Where x.CIF = Propietario.identification
                                                       ).FirstOrDefault
                        If entdatosbd IsNot Nothing Then
                            If String.IsNullOrWhiteSpace(EPPropietario.Telefono1) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Telefono1) Then
                                EPPropietario.Telefono1 = entdatosbd.Telefono1
                            End If
                            If String.IsNullOrWhiteSpace(EPPropietario.Telefono2) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Telefono2) Then
                                EPPropietario.Telefono2 = entdatosbd.Telefono2
                            End If
                            If String.IsNullOrWhiteSpace(EPPropietario.Email) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Email) Then
                                EPPropietario.Email = entdatosbd.Email
                            End If
                        End If
                    End If
                    ' The owner link is saved right away, so the owner row exists before the
                    ' driver checks that follow.
                    bd.AddToentidadespolizas(EPPropietario)
                    bd.SaveChanges()
                Else
                    EPTomador.EsPropietario = True
                End If

                ' The holder is checked before the owner. When the owner is the holder,
                ' `EPPropietario` is Nothing, but a habitual driver equal to the owner is then
                ' also equal to the holder and is caught by this first branch. So the Nothing link
                ' is never touched.
                If Habitual.identification = TomadorIdentificacion Then
                    EPTomador.EsConductorHabitual = True
                ElseIf Habitual.identification = Propietario.identification Then
                    EPPropietario.EsConductorHabitual = True
                Else
                    ' A habitual driver who is neither holder nor owner gets an entity matched by
                    ' `CIF`, or a new one, plus a link flagged only as habitual driver.
                    Dim NuevaEntidadHabitual As Boolean = False
                    Dim entidadhabitual As entidades = (From x In bd.entidades
                                                        Where x.CIF = Habitual.identification).FirstOrDefault
                    If entidadhabitual Is Nothing Then
                        entidadhabitual = New entidades
                        NuevaEntidadHabitual = True
                    End If
                    entidadhabitual = ProcesarEntidad(bd, entidadhabitual, Habitual)
                    Dim dirHabitual As direcciones = ProcesarDireccionPostal(bd, entidadhabitual, "conductor habitual", Habitual _
                                                       , Poliza, Datos.DatosPoliza.quotationId, Poliza.NumeroPoliza)
                    If dirHabitual IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(dirHabitual) Then
                        entidadhabitual.direcciones1 = dirHabitual
                    Else
                        entidadhabitual.direcciones1 = Nothing
                    End If
                    EPHabitual = New entidadespolizas
                    EPHabitual.polizassg = Poliza
                    EPHabitual.entidades = entidadhabitual
                    If dirHabitual IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(dirHabitual) Then
                        EPHabitual.direcciones = dirHabitual
                    Else
                        EPHabitual.direcciones = Nothing
                    End If
                    EPHabitual.Telefono1 = Habitual.mainPhone
                    EPHabitual.Telefono2 = Habitual.otherPhone
                    EPHabitual.Email = Habitual.email

                    EPHabitual.EsConductorHabitual = True

                    '[#2678] Añado recuperación en entidad en BD.
                    If String.IsNullOrWhiteSpace(EPHabitual.Telefono1) OrElse String.IsNullOrWhiteSpace(EPHabitual.Email) Then
                        Dim entdatosbd As entidades = (From x In bd.entidades
                                                       Where x.CIF = Habitual.identification
                                                       ).FirstOrDefault
                        If entdatosbd IsNot Nothing Then
                            If String.IsNullOrWhiteSpace(EPHabitual.Telefono1) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Telefono1) Then
                                EPHabitual.Telefono1 = entdatosbd.Telefono1
                            End If
                            If String.IsNullOrWhiteSpace(EPHabitual.Telefono2) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Telefono2) Then
                                EPHabitual.Telefono2 = entdatosbd.Telefono2
                            End If
                            If String.IsNullOrWhiteSpace(EPHabitual.Email) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Email) Then
                                EPHabitual.Email = entdatosbd.Email
                            End If
                        End If
                    End If


                    ' The habitual driver link is persisted immediately, like the owner link.
                    bd.AddToentidadespolizas(EPHabitual)
                    bd.SaveChanges()
                End If

                ' An occasional driver is optional. When present, it follows the same precedence:
                ' holder first, then owner, otherwise a new link flagged only as occasional
                ' driver.
                If Ocasional IsNot Nothing Then
                    If Ocasional.identification = TomadorIdentificacion Then
                        EPTomador.EsConductorOcasional = True
                    ElseIf Ocasional.identification = Propietario.identification Then
                        EPPropietario.EsConductorOcasional = True
                    Else
                        Dim NuevaEntidadConductor As Boolean = False
                        Dim entidadconductor As entidades = (From x In bd.entidades
                                                             Where x.CIF = Ocasional.identification).FirstOrDefault
                        If entidadconductor Is Nothing Then
                            entidadconductor = New entidades
                            NuevaEntidadConductor = True
                        End If
                        ' The occasional driver's entity is updated from the Avant2 summary, and
                        ' the address is kept only if it has enough information.
                        entidadconductor = ProcesarEntidad(bd, entidadconductor, Ocasional)
                        Dim dirOcasional As direcciones = ProcesarDireccionPostal(bd, entidadconductor, "conductor ocasional", Ocasional _
                                                         , Poliza, Datos.DatosPoliza.quotationId, Poliza.NumeroPoliza)
                        If dirOcasional IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(dirOcasional) Then
                            entidadconductor.direcciones1 = dirOcasional
                        Else
                            entidadconductor.direcciones1 = Nothing
                        End If
                        EPConductorOcasional = New entidadespolizas
                        EPConductorOcasional.polizassg = Poliza
                        EPConductorOcasional.entidades = entidadconductor
                        If dirOcasional IsNot Nothing AndAlso DireccionPostalContieneInformacionSuficiente(dirOcasional) Then
                            EPConductorOcasional.direcciones = dirOcasional
                        Else
                            EPConductorOcasional.idDireccion = Nothing
                        End If
                        EPConductorOcasional.Telefono1 = Ocasional.mainPhone
                        EPConductorOcasional.Telefono2 = Ocasional.otherPhone
                        EPConductorOcasional.Email = Ocasional.email

                        EPConductorOcasional.EsConductorOcasional = True

                        '[#2678] Añado recuperación en entidad en BD.
                        If String.IsNullOrWhiteSpace(EPConductorOcasional.Telefono1) OrElse String.IsNullOrWhiteSpace(EPConductorOcasional.Email) Then
                            Dim entdatosbd As entidades = (From x In bd.entidades
                                                           Where x.CIF = Ocasional.identification
                                                           ).FirstOrDefault
                            If entdatosbd IsNot Nothing Then
                                If String.IsNullOrWhiteSpace(EPConductorOcasional.Telefono1) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Telefono1) Then
                                    EPConductorOcasional.Telefono1 = entdatosbd.Telefono1
                                End If
                                If String.IsNullOrWhiteSpace(EPConductorOcasional.Telefono2) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Telefono2) Then
                                    EPConductorOcasional.Telefono2 = entdatosbd.Telefono2
                                End If
                                If String.IsNullOrWhiteSpace(EPConductorOcasional.Email) AndAlso Not String.IsNullOrWhiteSpace(entdatosbd.Email) Then
                                    EPConductorOcasional.Email = entdatosbd.Email
                                End If
                            End If
                        End If

                        ' The occasional driver link is saved on its own before the policy-level
                        ' collections are filled.
                        bd.AddToentidadespolizas(EPConductorOcasional)
                        bd.SaveChanges()
                    End If
                End If

            ElseIf Datos.DatosPoliza.product.ToLower = "hogar" Then
                ' Agrupamos la cadena en Bienes y Garantías:
                If Not TipoPoliza.DatosRiesgos Is Nothing Then
                    ' The address lookup below does not use `riesgo`. With several risks, every
                    ' iteration recomputes the same values from the x3 document.
                    Dim riesgos() = TipoPoliza.DatosRiesgos
                    For Each riesgo In riesgos
                        If Not x3PolizaExtendidaAvant2 Is Nothing Then
                            Debug.WriteLine("sí hay x3")
                            Dim ns As XNamespace = "http://www.codeoscopic.com/avant/2016/home/XMLSchema"
                            Dim dir As XElement = Nothing
                            Try
                                ' The first element whose local name is "risk" is taken from
                                ' anywhere in the x3 tree, then its child named "address",
                                ' ignoring namespaces. If there is no "risk" element, the chained
                                ' call throws. That exception is swallowed, leaving `dir` as
                                ' Nothing and the insured goods unchanged.
                                dir = (From d As XElement In x3PolizaExtendidaAvant2.Root.DescendantsAndSelf
                                       Where d.Name.LocalName = "risk").FirstOrDefault.Elements.FirstOrDefault(Function(d) d.Name.LocalName = "address")
                            Catch ex As Exception

                            End Try

                            If dir IsNot Nothing Then
                                ' The insured goods become the formatted address with town, cut to
                                ' 300 characters. The guarantees take the risk summary, also
                                ' limited to 300.
                                Poliza.BienesAsegurados = ComponerDireccionConPoblacionDesdeXElementAddress(dir).Acortar(300).Trim
                            End If
                            Poliza.Garantias = Datos.DatosPoliza.riskSummary.Acortar(300).Trim
                        Else
                            Debug.WriteLine("no hay x3")
                        End If
                    Next
                    ' Both fields are cut to 300 characters and trimmed once more after the loop,
                    ' whichever iterations assigned them.
                    Poliza.BienesAsegurados = Poliza.BienesAsegurados.Acortar(300).Trim
                    Poliza.Garantias = Poliza.Garantias.Acortar(300).Trim
                End If
            Else
                ' For other products the risk descriptions are joined with ". ". For example,
                ' risks "A" and "B" give "A. B. ", which the trim turns into "A. B.", all limited
                ' to 300 characters.
                Poliza.BienesAsegurados = ""
                If Not TipoPoliza.DatosRiesgos Is Nothing Then
                    Dim riesgos() = TipoPoliza.DatosRiesgos
                    For Each riesgo In riesgos
                        Poliza.BienesAsegurados &= riesgo.DescripcionRiesgo & ". "
                    Next
                    Poliza.BienesAsegurados = Poliza.BienesAsegurados.Acortar(300).Trim
                End If
            End If

            ' The holder link is always added. Owner and driver links exist only for vehicle
            ' products, and only when that person differs from the ones already linked.
            Poliza.entidadespolizas.Add(EPTomador)

            If Not EPPropietario Is Nothing Then
                Poliza.entidadespolizas.Add(EPPropietario)
            End If
            If Not EPHabitual Is Nothing Then
                Poliza.entidadespolizas.Add(EPHabitual)
            End If
            If Not EPConductorOcasional Is Nothing Then
                Poliza.entidadespolizas.Add(EPConductorOcasional)
            End If


            ' The policy is added only when no row with its id exists yet. Earlier saves have
            ' usually already inserted it through the holder link, and this check avoids adding it
            ' twice.
            If (From x In bd.polizassg
                Where x.idPoliza = Poliza.idPoliza).Count = 0 Then
                bd.polizassg.AddObject(Poliza)
            End If

            'guardar datos de la póliza
            bd.SaveChanges()

            Console.WriteLine(Poliza.idPoliza)

            ' The whole `Datos` payload is serialized and stored as UTF-16 bytes, in a file of
            ' type "TIPFIC.PRESUPUESTO" set as the policy's main file.
            Dim xmlAvant2 As String = tsl5.Utilidades.Serializar(Datos)
            Dim ficheroXML As New ficheros
            ficheroXML.idTipo = (From x In bd.enumeraciones
                                 Where x.Codigo = "TIPFIC.PRESUPUESTO").First.idEnumeracion
            ficheroXML.NombreFichero = "avant2.xml"
            ficheroXML.Fichero = System.Text.Encoding.Unicode.GetBytes(xmlAvant2)
            ficheroXML.Descripcion = "Documentos XML de Avant2"
            Poliza.ficheros = ficheroXML

            'Ahora que ya tiene id de póliza, conéctese con avant, que ya le tenemos, y coja los docs que quiera llevarse. 
            'los mete dentro de la póliza, por supuesto.

            Dim respuestaAPI As String = ""
            Dim respuestaAPIok As Boolean = False
            Dim listadocs As Queue(Of Documento)

            Try
                ' Documents are requested from the insurer by the uppercased-input policy number.
                ' A failure is logged and rethrown, so the outer catch wraps the message a second
                ' time.
                listadocs = SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza(numPoliza, respuestaAPI, respuestaAPIok)
            Catch ex As Exception
                bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.EXCEPCION, "Excepción al llamar al método `SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza()` en `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaCompleta()`.", "", False, "", True, ex)
                Throw New Exception(ex.Message, ex)
            End Try


            Dim fichero = Nothing
            ' Every fetched document is stored with the "TIPFIC.DOCPOL" file type. If that
            ' enumeration is missing, `First` aborts the method.
            Dim tipoDocumento As Integer = (From x In bd.enumeraciones
                                            Where x.Codigo = "TIPFIC.DOCPOL").First.idEnumeracion

            ' #3944
            ' Estos docs vienen del Multitarificador EN EXCLUSIVA. NO DEBENENTRAR POR LA GESTIÓN AUTOMÁTICA QUE HAY AQUÍ.
            For Each doc In listadocs
                ' Each document becomes a file tagged with the policy id, which is known because
                ' the policy was saved above. It is wrapped in a "OTROS" policy document. A
                ' failure on one document is logged and the loop moves on to the next.
                Try
                    fichero = New ficheros
                    fichero.Descripcion = "Documento Avant2"
                    fichero.Fecha = DateTime.Now
                    fichero.idTipo = tipoDocumento
                    fichero.Fichero = doc.contenido
                    fichero.NombreFichero = doc.nombre
                    fichero.idAplicacion = Poliza.idPoliza

                    Dim doctopol As New documentospolizassg
                    doctopol.Descripcion = "OTROS"
                    doctopol.ficheros = fichero

                    doctopol.FechaComprobacion = DateTime.Now
                    doctopol.Fecha = DateTime.Now
                    ' The branch id is read back from the database for the policy's branch. The
                    ' requested-document template is matched on that branch and on
                    ' `idTipoDocumento`, and when none matches the link stays Nothing.
                    Dim idramo As Integer = (From x In bd.ramos
                                             Where x.idRamo = Poliza.idRamo).FirstOrDefault.idRamo


                    Dim doasol As documentosasolicitar = (From x In bd.documentosasolicitar
                                                          Where x.idRamo = idramo And x.idTipo = idTipoDocumento).FirstOrDefault

                    doctopol.documentosasolicitar = doasol

                    Poliza.documentospolizassg.Add(doctopol)

                Catch ex As Exception
                    bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.EXCEPCION, "Excepción al intentar iterar la lista de documentos de la póliza en `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaCompleta()`.", "Es posible que no exista ningún documento.", False, "", True, ex)
                End Try
            Next

            '#3944
            'Hasta el 07/04/2022 hacíamos toda la gestión de documentos (deshaciéndonos de los falsos positivos con el xls de txes y 
            'almacenando todos los demás) 
            'AUNQUE LOS DOCS YA NOS VENGAN CLASIFICADOS DESDE EL MULTITARIFICADOR.
            'No debemos hacer eso, tenemos que dejar que los docs (a excepción del xml de multitarificador, que es el único que sí 
            'que ha sido comprobado), formen parte de la Gestión automática de documentos ya que, si atienden a unos requisitos, sea
            'cual sea el nombre, serán recolectados por Avant y almacenados en Seltefen.
            bdGestionSeltefen.documentospolizassg.GeneraDocumentosASolicitar(bd, Poliza, Nothing)

            ' The final save persists the payload file, the fetched documents and the document
            ' requests generated on the line above.
            bd.GuardarCambios()

            ' The same fallback agent check as earlier. It now stores a mail record carrying the
            ' saved policy, the quotation id and the EIAC agent code, which is why it has to come
            ' after the final save.
            If agente.Codigo = "3" Then
                'Para pasar email
                bdGestionSeltefen.Utilidades.GenerarRegistroCorreoAvant2Agente3(bd, Poliza, Datos.DatosPolizaExtendidos.quotationId, cod_agente)
            End If

            bdGestionSeltefen.Utilidades.AñadeLogNombre("Avant2", tsl5.Enumeraciones.TipoLog.INFORMACION_BUENA, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.CrearPolizaCompleta()`.", "", False, "", False, Nothing)

            ' The returned policy is already saved and carries its id, parties, files and
            ' documents.
            Return Poliza


        Catch ex As Exception
            ' Every failure is rethrown with the policy number prepended and the original kept as
            ' the inner exception. Anything saved before the failure stays in the database.
            Throw New Exception("Error en Póliza: " & numPoliza & " " & ex.Message, ex)
        End Try
    End Function

End Class
