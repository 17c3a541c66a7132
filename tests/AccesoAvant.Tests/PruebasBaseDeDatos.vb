Imports AccesoAvant
Imports bdGestionSeltefen
Imports bdGestionSeltefen.RSAvant2
Imports Xunit

''' <summary>
''' Checks single ProcesosAvant2 steps against the real database that the shared Entorno fixture
''' builds once for the whole "Entorno" collection. Because that database keeps its rows between
''' tests, each test gives its persons their own identification numbers (00000010A, 00000011B…) and
''' its own policy numbers. Entity and address tests call ProcesarEntidad before
''' ProcesarDireccionPostal, because the address is attached to the entity the first call returns.
''' Log lines are read back through Entorno.Log from Avant2.log under SELTEFEN_LOGS, and mails are
''' read from the correos table.
''' </summary>
<Collection("Entorno")>
Public Class PruebasBaseDeDatos

    Private ReadOnly entorno As Entorno

    Public Sub New(entorno As Entorno)
        Me.entorno = entorno
    End Sub

    <Fact>
    Sub RegistraUnTomadorYSuDireccionUnaSolaVez()
        ' Presupuesto without a new id loads sample 1001 unchanged, so only the identification is
        ' overridden to keep this person apart from the other tests' persons.
        Dim persona As PersonSummary = Presupuesto(1001).holder
        persona.identification = "00000010A"
        Using bd As New gestionseltefenEntities
            Dim entidad = ProcesosAvant2.ProcesarEntidad(bd, New entidades, persona)
            Dim direccion = ProcesosAvant2.ProcesarDireccionPostal(bd, entidad, "tomador", persona, Nothing, "10", "P-10")
            Assert.Equal("GARCÍA LÓPEZ, ANA", entidad.RazonSocial)
            Assert.Equal("ana.garcia@correo.example", entidad.Email)
            Assert.Equal(bd.enumeraciones.Single(Function(x) x.Codigo = "SEXO.MUJER").idEnumeracion, entidad.idSexo)
            Assert.Equal("CALLE MAYOR, 5, PISO 2, PUERTA B", direccion.Direccion)
            Assert.Equal("28079", direccion.CodigoMunicipio)
            ' The second pass reloads the stored entity by CIF and sends the same person again;
            ' equal idDireccion and a single address prove that a repeated import reuses the
            ' address instead of adding one.
            Dim otraVez = ProcesosAvant2.ProcesarDireccionPostal(bd, ProcesosAvant2.ProcesarEntidad(bd, bd.entidades.Single(Function(x) x.CIF = "00000010A"), persona), "tomador", persona, Nothing, "10", "P-10")
            Assert.Equal(direccion.idDireccion, otraVez.idDireccion)
            Assert.Single(entidad.direcciones)
        End Using
        Using bd As New gestionseltefenEntities
            Dim entidad = bd.entidades.Single(Function(x) x.CIF = "00000010A")
            ' A fresh context with the entity's address link cleared checks that processing again
            ' relinks the existing address (direcciones1 ends on the same idDireccion) and still
            ' leaves one address.
            entidad.idDireccion = Nothing
            Dim direccion = ProcesosAvant2.ProcesarDireccionPostal(bd, entidad, "tomador", persona, Nothing, "11", "P-11")
            Assert.Equal(1, entidad.direcciones.Count)
            Assert.Equal(direccion.idDireccion, entidad.direcciones1?.idDireccion)
        End Using
    End Sub

    <Fact>
    Sub SinDireccionSuficienteNoGuardaNingunaYLoAnota()
        Dim habitual As PersonSummary = Presupuesto(1001).holder
        habitual.identification = "00000011B"
        habitual.postalAddress = Nothing
        Dim propietario As PersonSummary = Presupuesto(1001).holder
        propietario.identification = "00000012C"
        propietario.postalAddress.town = ""
        Using bd As New gestionseltefenEntities
            Assert.Null(ProcesosAvant2.ProcesarDireccionPostal(bd, ProcesosAvant2.ProcesarEntidad(bd, New entidades, habitual), "conductor habitual", habitual, Nothing, "12", "P-12"))
            Assert.Null(ProcesosAvant2.ProcesarDireccionPostal(bd, ProcesosAvant2.ProcesarEntidad(bd, New entidades, propietario), "propietario", propietario, Nothing, "13", "P-13"))
        End Using
        ' The expected text includes the policy number passed as the last argument, here P-12.
        Assert.Contains("[INFORMACION] No ha llegado la dirección postal del conductor habitual. — No ha llegado la dirección postal del conductor habitual. Nº de póliza: `P-12`", entorno.Log())
        Assert.Contains("[INFORMACION] No hay información suficiente en la dirección postal del propietario.", entorno.Log())
    End Sub

    <Fact>
    Sub ObtieneLaCompaniaSegunNombrePolizaYProducto()
        Using bd As New gestionseltefenEntities
            ' ObtenerCompania returns Object, so the result is cast to companias before its Codigo
            ' is read.
            Dim codigo = Function(nombre As String, numero As String, producto As String) CType(ProcesosAvant2.ObtenerCompania(bd, nombre, numero, producto), companias).Codigo
            Assert.Equal("0025", codigo("Generali ON", "04123", "Hogar"))
            Assert.Equal("0008", codigo("Generali ON", "05123", "Hogar"))
            Assert.Equal("0025", codigo("Generali", "04123", "Comercios"))
            ' Generali with a number starting 04 goes to 0025 only when the product is COMERCIOS,
            ' so "Autos" falls back to 0008.
            Assert.Equal("0008", codigo("Generali", "04123", "Autos"))
            Assert.Equal("0008", codigo("Liberty", "UVG123", "Autos"))
            Assert.Equal("0025", codigo("Liberty", "UVG123", "Hogar"))
            ' Ocaso has no Case of its own, so it is found through the name-contains lookup in
            ' companias; the schema's row is expected to carry code 0013.
            Assert.Equal("0013", codigo("Ocaso", "1", "Decesos"))
            ' A name that no company contains raises an Exception whose message quotes the text as
            ' received.
            Dim ex = Assert.Throws(Of Exception)(Sub() ProcesosAvant2.ObtenerCompania(bd, "Desconocida", "1", "Autos"))
            Assert.Equal("Compañía no encontrada 'Desconocida'", ex.Message)
        End Using
    End Sub

    ''' <summary>
    ''' An unknown branch name is expected to give the branch with code 9999, and collection type 3
    ''' is expected to give Nothing rather than an id.
    ''' </summary>
    <Fact>
    Sub ObtieneElRamoYElTipoDeCobro()
        Using bd As New gestionseltefenEntities
            Assert.Equal("3", ProcesosAvant2.ObtenerRamo(bd, "hogar").Codigo)
            Assert.Equal("9999", ProcesosAvant2.ObtenerRamo(bd, "Patinetes").Codigo)
            Assert.Equal(bd.enumeraciones.Single(Function(x) x.Codigo = "TCO.A").idEnumeracion, ProcesosAvant2.ObtenerTipoCobro(bd, 1))
            Assert.Equal(bd.enumeraciones.Single(Function(x) x.Codigo = "TCO.U").idEnumeracion, ProcesosAvant2.ObtenerTipoCobro(bd, 7))
            Assert.Null(ProcesosAvant2.ObtenerTipoCobro(bd, 3))
        End Using
    End Sub

    <Fact>
    Sub NotificarUnProblemaDejaElCorreoPendiente()
        ' The notice is only queued: the test expects one correos row with the default account and
        ' Enviado still False.
        ProcesosAvant2.NotificarProblemaSeltefenSegunRamo("Prueba de aviso", "Cuerpo del aviso", Nothing)
        Using bd As New gestionseltefenEntities
            Dim correo = bd.correos.Single(Function(x) x.Asunto = "Prueba de aviso")
            Assert.Equal("soporte@proveedor.example", correo.Destinatario)
            Assert.Equal("DEFECTO", correo.cuentascorreo.Codigo)
            Assert.False(correo.Enviado)
        End Using
    End Sub

End Class
