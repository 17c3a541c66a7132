Imports System.IO
Imports AccesoAvant
Imports bdGestionSeltefen
Imports bdGestionSeltefen.RSAvant2
Imports ProcesosEIAC_V5
Imports Xunit

''' <summary>
''' Runs whole imports end to end against the stub and the shared database. Each test takes a
''' sample, gives it a new quotation id (which also moves its issue date to 2025) and its own policy
''' number, publishes it to the stub, fetches it back through ProcesosAvant2's SOAP calls, builds a
''' CodeoscopicV5 and imports it with CrearPolizaCompleta or CrearPolizaParcial in a context of its
''' own. The result is then read through the class's bd context, which lives as long as the test
''' instance and is disposed in Dispose.
''' </summary>
<Collection("Entorno")>
Public Class PruebasImportacion
    Implements IDisposable

    Private ReadOnly entorno As Entorno
    ''' <summary>
    ''' Also used to read correos rows written by the import, so a test can count the notices a
    ''' policy produced.
    ''' </summary>
    Private ReadOnly bd As New gestionseltefenEntities

    ''' <summary>El agente 1234 con su subagente S01 y dos documentos a solicitar en Autos.</summary>
    Public Sub New(entorno As Entorno)
        Me.entorno = entorno
        ' The database is shared by the collection, so the agent, its subagent and the Autos
        ' documents are only inserted by the first instance that finds agent 1234 missing.
        If Not bd.agentes.Any(Function(a) a.Codigo = "1234") Then
            bd.subagentes.Add(New subagentes With {.Codigo = "S01", .agentes = New agentes With {.Codigo = "1234"}})
            Dim autos As Integer = bd.ramos.Single(Function(r) r.Codigo = "1").idRamo
            ' Ramo "1" gets one DOCPOL and one PRESUPUESTO entry; the Autos test expects imported
            ' files under "Condiciones firmadas" and "Permiso de circulación" left without a file.
            bd.documentosasolicitar.Add(New documentosasolicitar With {.idRamo = autos, .idTipo = Tipo("TIPFIC.DOCPOL"), .Descripcion = "Condiciones firmadas"})
            bd.documentosasolicitar.Add(New documentosasolicitar With {.idRamo = autos, .idTipo = Tipo("TIPFIC.PRESUPUESTO"), .Descripcion = "Permiso de circulación"})
            bd.SaveChanges()
        End If
    End Sub

    ''' <summary>
    ''' Single throws if the code is missing from enumeraciones or appears twice.
    ''' </summary>
    Private Function Tipo(codigo As String) As Integer
        Return bd.enumeraciones.Single(Function(x) x.Codigo = codigo).idEnumeracion
    End Function

    ''' <summary>Lo que el programa junta antes de importar: el presupuesto extendido y su EIAC.</summary>
    Private Function DatosDe(q As QuotationSummary, eiac As XDocument, documentos As String()) As CodeoscopicV5
        ' The files must be in the stub's folder before the SOAP calls, because the stub reads its
        ' folder on every request.
        entorno.Publicar(q, eiac, documentos)
        Dim info As String = "", exito As Boolean = False
        ' extended is True because the stub drops holder and risk from non-extended answers, and
        ' the import needs both.
        Dim extendido = ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorQuotationID(q.quotationId, q.issueDate, True, info, exito)
        Dim texto As String = ProcesosAvant2.SolicitarExportacionDatosPolizaPorID(q.quotationId, info, exito)
        ' The same extended quotation fills both DatosPoliza slots, and userCode comes from its
        ' user, so a test that changes q.user changes the user the import sees.
        Return New CodeoscopicV5 With {
            .DatosPoliza = extendido, .DatosPolizaExtendidos = extendido,
            .DatosPolizaAdditionalInformation = New DatosAdicionales With {.userCode = extendido.user},
            .DatosEIAC = ProcesosAvant2.XmlDeserializeFromString(ProcesosAvant2.EliminarNamespacesCodeoscopic(texto), GetType(EIAC))}
    End Function

    Private Function Importar(q As QuotationSummary, eiac As XDocument, ParamArray documentos As String()) As polizassg
        Dim datos = DatosDe(q, eiac, documentos)
        Dim numero As String = q.issuances(0).policyNumber
        Using contexto As New gestionseltefenEntities
            ' The import runs in its own context; only the new idPoliza crosses over, and the
            ' policy is loaded again through bd.
            Dim id As Integer = ProcesosAvant2.CrearPolizaCompleta(contexto, numero, numero, datos, Tipo("TIPFIC.DOCPOL"), Nothing, XDocument.Parse(ProcesosAvant2.SerializarObjeto(datos.DatosPolizaExtendidos))).idPoliza
            Return bd.polizassg.Find(id)
        End Using
    End Function

    <Fact>
    Sub ImportaUnaPolizaDeAutosCompleta()
        ' Both files go under the DOCPOL entry, so the PRESUPUESTO entry is expected to stay as
        ' the single document without a file; four distinct roles are expected across four
        ' entities.
        Dim poliza = Importar(Presupuesto(1001, 4001, "AU-4001"), Eiac(1001), "condiciones.txt", "recibo.txt")
        Assert.Equal("1234", poliza.agentes.Codigo)
        Assert.Equal("S01", poliza.subagentes.Codigo)
        Assert.Equal("1234ABC", poliza.Matricula)
        Assert.Equal("ES9121000418450200051332", poliza.IBAN)
        Dim papel = Function(cif As String) poliza.entidadespolizas.Single(Function(e) e.entidades.CIF = cif)
        Assert.True(papel("12345678Z").EsTomador AndAlso papel("12345678Z").EsPagador)
        Assert.True(papel("87654321X").EsPropietario)
        Assert.True(papel("11223344B").EsConductorHabitual)
        Assert.True(papel("55667788C").EsConductorOcasional)
        Assert.Equal(4, poliza.entidadespolizas.Count)
        Assert.Equal("AVENIDA DE LA CONSTITUCIÓN, S/N", papel("87654321X").direcciones.Direccion)
        Assert.Equal("avant2.xml", poliza.ficheros.NombreFichero)
        Dim conFichero = poliza.documentospolizassg.Where(Function(d) d.ficheros IsNot Nothing)
        Assert.Equal({"condiciones.txt", "recibo.txt"}, conFichero.Select(Function(d) d.ficheros.NombreFichero).Order())
        Assert.All(conFichero, Sub(d) Assert.Equal("Condiciones firmadas", d.documentosasolicitar.Descripcion))
        Assert.Equal("Permiso de circulación", poliza.documentospolizassg.Single(Function(d) d.ficheros Is Nothing).Descripcion)
    End Sub

    <Fact>
    Sub ImportaUnaPolizaDeHogarConLaDireccionDelRiesgo()
        ' No documents are passed, so Publicar creates no policy folder for HG-4002.
        Dim poliza = Importar(Presupuesto(1002, 4002, "HG-4002"), Eiac(1002))
        Assert.Equal("PASEO DE LA CASTELLANA, 200, PISO 7, PUERTA A, 28046 MADRID", poliza.BienesAsegurados)
        Assert.Equal("Vivienda habitual, 90 m2", poliza.Garantias)
        Assert.Equal("0051", poliza.companias.Codigo)
        Assert.Equal("3", poliza.ramos.Codigo)
        Assert.Equal("B12345674", poliza.entidadespolizas.Single(Function(e) e.EsTomador).entidades.CIF)
    End Sub

    <Fact>
    Sub OtrosProductosDescribenCadaRiesgo()
        ' With product Decesos and no risk, BienesAsegurados is expected to be built from the EIAC
        ' sample's objects instead of the risk address.
        Dim q = Presupuesto(1002, 4003, "DC-4003")
        q.product = "Decesos"
        q.risk = Nothing
        Assert.Equal("Continente. Contenido.", Importar(q, Eiac(1002)).BienesAsegurados)
    End Sub

    ''' <summary>
    ''' One EIAC document is edited between imports, each under a new id: a 29-character value is
    ''' expected to be cut to its first 24 characters, and an IBAN that fails validation is expected
    ''' to be dropped with a mail naming only that policy.
    ''' </summary>
    <Fact>
    Sub UnIbanLargoSeCortaYUnoNoValidoSeDescartaConAviso()
        Dim eiac = Muestras.Eiac(1001)
        Cambiar(eiac, "Iban", "ES9121000418450200051332 0000")
        Assert.Equal("ES9121000418450200051332", Importar(Presupuesto(1001, 4004, "AU-4004"), eiac).IBAN)
        Cambiar(eiac, "Iban", "ES0021000418450200051332")
        Assert.Null(Importar(Presupuesto(1001, 4005, "AU-4005"), eiac).IBAN)
        Dim avisos = bd.correos.Where(Function(c) c.Asunto = "Avant2: Ha llegado un IBAN que no es válido.").Select(Function(c) c.Cuerpo).ToList()
        Assert.Contains(avisos, Function(c) c.Contains("AU-4005"))
        Assert.DoesNotContain(avisos, Function(c) c.Contains("AU-4004"))
        ' Allianz maps to 0021 and the sample is ramo "1", and this IBAN is one of the two that
        ' ObtenerTipoPago checks, so the policy must get TIPP.CO with the IBAN set to "".
        Dim allianz = Presupuesto(1001, 4009, "AU-4009")
        allianz.issuedCompanyName = "Allianz"
        Cambiar(eiac, "Iban", "ES2931870812811095010623")
        Dim cobroCorreduria = Importar(allianz, eiac)
        Assert.Equal(Tipo("TIPP.CO"), cobroCorreduria.idTipoPago)
        Assert.Equal("", cobroCorreduria.IBAN)
    End Sub

    <Fact>
    Sub ElAgenteSaleDelSubagenteOEsElAgente3()
        ' With user AV7777 the agent is expected to come from the subagent in the EIAC; blanking
        ' the first ValorSubdato removes that path, so the second policy goes to agent 3 with a
        ' Slack line and a single mail.
        Dim q = Presupuesto(1001, 4006, "AU-4006")
        q.user = "AV7777"
        Assert.Equal("1234", Importar(q, Eiac(1001)).agentes.Codigo)
        q = Presupuesto(1001, 4007, "AU-4007")
        q.user = "AV7777"
        Dim sinSubagente = Eiac(1001)
        Cambiar(sinSubagente, "ValorSubdato", "")
        Assert.Equal("3", Importar(q, sinSubagente).agentes.Codigo)
        Assert.Contains("AU-4007", File.ReadAllText(Path.Combine(entorno.Datos, "slack.log")))
        Assert.Single(bd.correos.Where(Function(c) c.Asunto = "Avant2: póliza AU-4007 incorporada al agente 3"))
        Assert.Empty(bd.correos.Where(Function(c) c.Asunto = "Avant2: póliza AU-4006 incorporada al agente 3"))
    End Sub

    <Fact>
    Sub ImportaUnaPolizaParcial()
        ' The partial import keeps the quotation id as idMultitarificador (4008) and is expected
        ' to leave exactly one notice mail.
        Dim datos = DatosDe(Presupuesto(1001, 4008, "AU-4008"), Eiac(1001), {"condiciones.txt"})
        Dim id As Integer
        Using contexto As New gestionseltefenEntities
            id = ProcesosAvant2.CrearPolizaParcial(contexto, datos, Tipo("TIPFIC.DOCPOL")).idPoliza
        End Using
        Dim poliza = bd.polizassg.Find(id)
        Assert.Equal("AU-4008", poliza.NumeroPoliza)
        Assert.Equal(4008, poliza.idMultitarificador)
        Assert.Equal("TCO.A", poliza.enumeraciones1.Codigo)
        Assert.Equal("12345678Z", poliza.entidadespolizas.Single(Function(e) e.EsTomador).entidades.CIF)
        Assert.Equal("avant2.xml", poliza.ficheros.NombreFichero)
        Assert.Contains(poliza.documentospolizassg, Function(d) d.ficheros?.NombreFichero = "condiciones.txt")
        Assert.Single(bd.correos.Where(Function(c) c.Asunto = "Avant2: incorporación parcial de la póliza AU-4008"))
    End Sub

    ''' <summary>
    ''' Disposes only the instance's own context; the rows written to the database remain for the
    ''' rest of the collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        bd.Dispose()
    End Sub

End Class
