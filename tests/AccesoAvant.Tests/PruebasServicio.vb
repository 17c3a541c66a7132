Imports AccesoAvant
Imports bdGestionSeltefen.RSAvant2
Imports ProcesosEIAC_V5
Imports Xunit

''' <summary>
''' Every test in the "Entorno" collection gets the same injected Entorno, and xUnit runs a
''' collection's tests one after another, so the key change in the last test never overlaps the
''' other tests.
''' </summary>
<Collection("Entorno")>
Public Class PruebasServicio

    Private ReadOnly entorno As Entorno
    ''' <summary>
    ''' info and exito receive the message and success flag that each ProcesosAvant2 call writes
    ''' back, so each assertion reads the values left by the call just before it.
    ''' </summary>
    Private info As String
    Private exito As Boolean

    ''' <summary>Tres presupuestos emitidos en 2031 (dos en marzo) y uno en curso con otra póliza.</summary>
    Public Sub New(entorno As Entorno)
        Me.entorno = entorno
        ' Of these three, only 3001 (1 March, on the range's first day) and 3002 (20 March) fall
        ' in March; 3003 lies outside the March search.
        For Each dato In {(3001, #3/1/2031#), (3002, #3/20/2031#), (3003, #5/1/2031#)}
            Dim q = Presupuesto(1001, dato.Item1, $"PN-{dato.Item1}")
            q.issueDate = dato.Item2
            entorno.Publicar(q, Eiac(1001), "condiciones.txt", "recibo.txt")
        Next
        ' 3004 belongs to 1002, has stateId 1 and is published without an EIAC document, yet the
        ' policy-number lookup below still finds it.
        Dim enCurso = Presupuesto(1002, 3004, "PN-3004")
        enCurso.stateId = 1
        entorno.Publicar(enCurso, Nothing)
    End Sub

    <Fact>
    Sub BuscaLosPresupuestosEmitidosEntreDosFechas()
        ' With these flags the listed quotations carry no holder, while the single lookup by id
        ' further down returns holder and risk filled in.
        Dim lista = ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha(#3/1/2031#, #3/31/2031#, False, True, info, exito)
        Assert.True(exito)
        Assert.Equal({3001, 3002}, lista.Select(Function(q) q.quotationId))
        Assert.Null(lista(0).holder)
    End Sub

    <Fact>
    Sub BuscaUnPresupuestoExtendidoPorSuId()
        Dim q = ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorQuotationID(3002, #3/20/2031#, True, info, exito)
        Assert.True(exito)
        Assert.Equal("12345678Z", q.holder.identification)
        Assert.Equal("1234ABC", Assert.IsType(Of CarSummary)(q.risk).plate)
    End Sub

    <Fact>
    Sub BuscaUnPresupuestoPorNumeroDePoliza()
        ' Date.MinValue is passed as the date; an unknown number yields Nothing, exito False and
        ' an info text starting with "FAILURE".
        Dim q = ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorNumeroPoliza("PN-3004", Date.MinValue, True, info, exito)
        Assert.True(exito)
        Assert.Equal(3004, q.quotationId)
        Assert.Null(ProcesosAvant2.SolicitarBusquedaPresupuestoUnicoPorNumeroPoliza("NO-EXISTE", Date.MinValue, True, info, exito))
        Assert.False(exito)
        Assert.StartsWith("FAILURE", info)
    End Sub

    <Fact>
    Sub ExportaLasPolizasEmitidasDesdeUnaFecha()
        For Each id In {3005, 3006}
            Dim q = Presupuesto(1002, id, $"PN-{id}")
            ' Yesterday lies inside the export range, which starts two days back.
            q.issueDate = Now.AddDays(-1)
            ' Inside this block the local eiac hides the Eiac function, because Visual Basic
            ' ignores case, so the call must be qualified with Muestras.
            Dim eiac = Muestras.Eiac(1002)
            Cambiar(eiac, "IdPersona", $"B{id}")
            entorno.Publicar(q, eiac)
        Next
        Dim texto = ProcesosAvant2.SolicitarExportacionDatosPolizasPorFecha(Today.AddDays(-2), info, exito)
        Assert.True(exito)
        ' Namespaces are stripped first so that XmlDeserializeFromString can bind the text to the
        ' EIAC type.
        Dim documento As EIAC = ProcesosAvant2.XmlDeserializeFromString(ProcesosAvant2.EliminarNamespacesCodeoscopic(texto), GetType(EIAC))
        Assert.Equal({"B3005", "B3006"}, documento.Objetos.Items.Select(Function(p) CType(p, tipo_poliza).Tomador.Item.IdPersona))
    End Sub

    <Fact>
    Sub ExportaLosDatosDeUnPresupuesto()
        Dim texto = ProcesosAvant2.SolicitarExportacionDatosPolizaPorID(3001, info, exito)
        Assert.True(exito)
        Assert.Equal("SUCCESS", info)
        Assert.Contains("<Iban>ES9121000418450200051332</Iban>", texto)
        ' A missing id returns an empty string, not Nothing, and info names the id that was not
        ' found.
        Assert.Equal("", ProcesosAvant2.SolicitarExportacionDatosPolizaPorID(9999, info, exito))
        Assert.False(exito)
        Assert.Equal("FAILURE — No existe el presupuesto 9999", info)
    End Sub

    <Fact>
    Sub DescargaLosDocumentosDeUnaPoliza()
        Dim documentos = ProcesosAvant2.SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza("PN-3001", info, exito)
        Assert.True(exito)
        ' Names come back in the order they were published; the last document's bytes decode as
        ' UTF-8 to the text checked next.
        Assert.Equal({"condiciones.txt", "recibo.txt"}, documentos.Select(Function(d) d.nombre))
        Assert.Equal("Contenido de recibo.txt", ProcesosAvant2.ConvertirDesdeArrayBytesHastaCadenaUTF8(documentos.Last().contenido))
        ' An unknown policy gives an empty collection, and unlike the other calls its info has no
        ' "FAILURE" prefix.
        Assert.Empty(ProcesosAvant2.SolicitarDocumentosDeLaAseguradoraPorNumeroDePoliza("NO-EXISTE", info, exito))
        Assert.False(exito)
        Assert.Equal("No existe la póliza NO-EXISTE", info)
    End Sub

    <Fact>
    Sub ConOtrasCredencialesElServicioResponde_FAILURE()
        ' The test changes the key in the server's configuration so that authentication fails; the
        ' Finally block puts the key back so later tests in the shared environment still
        ' authenticate.
        entorno.Servidor.Configuration("Avant2:Clave") = "otra"
        Try
            Assert.Null(ProcesosAvant2.SolicitarBusquedaPresupuestosPorFecha(#3/1/2031#, #3/31/2031#, False, True, info, exito))
            Assert.False(exito)
            Assert.StartsWith("FAILURE — Usuario o clave no válidos", info)
        Finally
            entorno.Servidor.Configuration("Avant2:Clave") = "<API_KEY>"
        End Try
    End Sub

End Class
