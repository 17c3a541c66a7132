Imports System.IO
Imports System.Text
Imports AccesoAvant
Imports bdGestionSeltefen
Imports bdGestionSeltefen.RSAvant2
Imports ProcesosEIAC_V5
Imports Xunit

''' <summary>
''' These tests use sample objects and fixed strings only, with no shared Entorno.
''' </summary>
Public Class PruebasTexto

    <Fact>
    Sub DatosAvantLeeUnPresupuestoGuardado()
        ' DatosAvant reads back a quotation that was serialized to text and then encoded as UTF-16
        ' bytes.
        Dim guardado As Byte() = Encoding.Unicode.GetBytes(tsl5.Utilidades.Serializar(Presupuesto(1001)))
        Dim leido = ProcesosAvant2.DatosAvant(guardado)
        Assert.Equal(1001, leido.quotationId)
        Assert.Equal("AU-0001001", leido.issuances(0).policyNumber)
        Assert.Equal("87654321X", Assert.IsType(Of CarSummary)(leido.risk).owner.identification)
    End Sub

    <Fact>
    Sub ComponeLasDireccionesConYSinPoblacion()
        ' With this sample, commas are dropped and the text is uppercased, number "0" becomes S/N,
        ' and floor and door appear as PISO and PUERTA. The town form then appends "postal code
        ' town".
        Dim pa As New PostalAddressSummary With {.streetType = "Calle,", .streetName = "Mayor, bajo", .number = "0", .floor = "2", .door = "B", .postalCode = "28013", .town = "Madrid"}
        Assert.Equal("CALLE MAYOR BAJO, S/N, PISO 2, PUERTA B", ProcesosAvant2.ComponerDireccionSinPoblacion(pa))
        Assert.Equal("CALLE MAYOR BAJO, S/N, PISO 2, PUERTA B, 28013 MADRID", ProcesosAvant2.ComponerDireccionConPoblacion(pa))
        ' With no postal code, only the town is appended after the comma.
        pa.postalCode = Nothing
        Assert.Equal("CALLE MAYOR BAJO, S/N, PISO 2, PUERTA B, MADRID", ProcesosAvant2.ComponerDireccionConPoblacion(pa))

        ' This element has no floor or door, so those parts are left out; the comma inside the
        ' street name is removed as well.
        Dim direccion = XElement.Parse("<address><streetType>Paseo</streetType><streetName>de la Castellana, 1</streetName><number>0</number><postalCode>28046</postalCode><town>Madrid</town></address>")
        Assert.Equal("PASEO DE LA CASTELLANA 1, S/N, 28046 MADRID", ProcesosAvant2.ComponerDireccionConPoblacionDesdeXElementAddress(direccion))
        Assert.Equal("PASEO DE LA CASTELLANA 1, S/N", ProcesosAvant2.ComponerDireccionSinPoblacionDesdeXElementAddress(direccion))
    End Sub

    <Fact>
    Sub LeeUnaExportacionEiacConSusEspaciosDeNombres()
        ' ToString keeps the default xmlns, which EliminarNamespacesCodeoscopic must remove before
        ' deserializing.
        Dim texto As String = Eiac(1001).ToString()
        Assert.Contains("xmlns=", texto)
        Dim documento As EIAC = ProcesosAvant2.XmlDeserializeFromString(ProcesosAvant2.EliminarNamespacesCodeoscopic(texto), GetType(EIAC))
        Dim poliza As tipo_poliza = documento.Objetos.Items(0)
        Assert.Equal("S01", poliza.OtrosDatos.First(Function(d) d.IdDato = "Agente").ValorSubdato)
        Assert.Equal("ES9121000418450200051332", poliza.GestionCobro.DatosFormaPago.Item.Iban)
        Assert.Equal(New Date(2026, 12, 15), poliza.Fechas.FechaEfectoInicial)
        ' Expiry falls one day short of a year after the effect date.
        Assert.Equal(New Date(2027, 12, 14), poliza.Fechas.FechaVencimiento)
        Assert.Equal("AN", poliza.FraccionPago.ToString())
        Assert.Equal("12345678Z", Assert.IsType(Of tipo_personafisica)(poliza.Tomador.Item).IdPersona)
        Assert.Single(documento.Cabecera.DatosProcesos.Item.DetalleProceso)
    End Sub

    <Fact>
    Sub AyudasDeTexto()
        ' "AV1234" loses its AV prefix, but "AV1" comes back unchanged.
        Assert.Equal("1234", CStr(ProcesosAvant2.LimpiarID("AV1234")))
        Assert.Equal("AV1", CStr(ProcesosAvant2.LimpiarID("AV1")))
        Assert.Equal("Póliza ñ", ProcesosAvant2.ConvertirDesdeArrayBytesHastaCadenaUTF8(Encoding.UTF8.GetBytes("Póliza ñ")))
        ' SerializarObjeto emits each property as an element named after it.
        Assert.Contains("<user>AV1</user>", ProcesosAvant2.SerializarObjeto(New Authentication With {.user = "AV1"}))
    End Sub

    <Fact>
    Sub ApañaElNumeroDePolizaSegunLaCompania()
        Dim autos As New ramos With {.Codigo = "1"}
        ' Company 0013 prefixes zeros, turning "123456789" into "00123456789". Company 0008
        ' uppercases and drops the hyphen and spaces, so "ab-12 " becomes "AB12". Company 0021
        ' pads "555" to "0555" under ramo 1 but leaves it unchanged under ramo 3.
        Assert.Equal("00123456789", ProcesosAvant2.ApañarNúmeroPóliza(New companias With {.Codigo = "0013"}, autos, "123456789"))
        Assert.Equal("AB12", ProcesosAvant2.ApañarNúmeroPóliza(New companias With {.Codigo = "0008"}, autos, "ab-12 "))
        Assert.Equal("0555", ProcesosAvant2.ApañarNúmeroPóliza(New companias With {.Codigo = "0021"}, autos, "555"))
        Assert.Equal("555", ProcesosAvant2.ApañarNúmeroPóliza(New companias With {.Codigo = "0021"}, New ramos With {.Codigo = "3"}, "555"))
    End Sub

End Class
