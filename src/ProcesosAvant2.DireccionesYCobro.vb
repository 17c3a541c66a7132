' Builds and compares postal addresses, and maps billing-period values to enumeration ids, for a
' shared partial class. BuscarSiExisteDireccionEnBD walks an entity's stored addresses and filters
' them with the direcciones overload of DireccionPostalContieneInformacionSuficiente. It hands
' each remaining address to EsLaMismaDireccion, which compares postal code, resolved municipality
' and composed street text against a PostalAddressSummary. The three tipo-de-cobro functions each
' turn an input value into a "TCO." code and look that code up in bd.enumeraciones to return its
' idEnumeracion.
Imports System.IO
Imports System.Xml.Serialization
Imports bdGestionSeltefen
Imports bdGestionSeltefen.RSAvant2
Imports System.Xml.Linq
Imports System.Text
Imports tsl5
Imports System.Data.Objects.SqlClient

Partial Public Class ProcesosAvant2

    ''' <summary>
    ''' Composición de la dirección sin hacer caso de nada, para ver qué ocurre
    ''' </summary>
    ''' <param name="address"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ComponerDireccionConPoblacionDesdeXElementAddress(ByRef address As XElement) As String
        Dim contienePostal As Boolean = False
        Dim sbDireccion As New Text.StringBuilder
        ' Commas are stripped only from the street type and name, so a comma there cannot be
        ' confused with the separators appended below. An empty street type leaves a leading space
        ' that the final Trim removes.
        sbDireccion.AppendFormat("{0} {1}", address.Elements("streetType").Value.NothingAVacio.Replace(",", "").Trim, address.Elements("streetName").Value.NothingAVacio.Replace(",", "").Trim)
        If Not String.IsNullOrWhiteSpace(address.Elements("number").Value) Then
            ' A number of "0" is rewritten to "S/N" in the element itself, so the caller's
            ' XElement is changed as a side effect and not just the returned text.
            If address.Elements("number").Value = "0" Then address.Elements("number").Value = "S/N"
            sbDireccion.AppendFormat(", {0}", address.Elements("number").Value.NothingAVacio.Trim)
        End If
        If Not String.IsNullOrWhiteSpace(address.Elements("block").Value) Then sbDireccion.AppendFormat(", bloque {0}", address.Elements("block").Value.NothingAVacio.Trim)
        If Not String.IsNullOrWhiteSpace(address.Elements("stairs").Value) Then sbDireccion.AppendFormat(", escalera {0}", address.Elements("stairs").Value.NothingAVacio.Trim)
        If Not String.IsNullOrWhiteSpace(address.Elements("floor").Value) Then sbDireccion.AppendFormat(", piso {0}", address.Elements("floor").Value.NothingAVacio.Trim)
        If Not String.IsNullOrWhiteSpace(address.Elements("door").Value) Then sbDireccion.AppendFormat(", puerta {0}", address.Elements("door").Value.NothingAVacio.Trim)
        If Not String.IsNullOrWhiteSpace(address.Elements("rest").Value) Then sbDireccion.AppendFormat(", {0}", address.Elements("rest").Value.NothingAVacio.Trim)
        ' contienePostal makes the town follow the postal code with a space instead of a comma.
        If Not String.IsNullOrWhiteSpace(address.Elements("postalCode").Value) Then
            sbDireccion.AppendFormat(", {0}", address.Elements("postalCode").Value.NothingAVacio.Trim)
            contienePostal = True
        End If
        If Not String.IsNullOrWhiteSpace(address.Elements("town").Value) Then
            If contienePostal Then
                sbDireccion.AppendFormat(" {0}", address.Elements("town").Value.NothingAVacio.Trim)
            Else
                sbDireccion.AppendFormat(", {0}", address.Elements("town").Value.NothingAVacio.Trim)
            End If
        End If

        ' Example: streetType "Calle", streetName "Mayor", number "0", postalCode "28001" and town
        ' "Madrid" give "CALLE MAYOR, S/N, 28001 MADRID". With no postal code the tail would be ",
        ' MADRID".
        Return sbDireccion.ToString.ToUpper.Trim
    End Function

    ''' <summary>
    ''' Indica si se puede realizar la comprobación de si existe la dirección en la base de datos
    ''' </summary>
    ''' <param name="pa"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function DireccionPostalContieneInformacionSuficiente(ByVal pa As PostalAddressSummary) As Boolean
        Dim contiene As Boolean = False
        If pa IsNot Nothing Then
            ' Postal code, town and street name must all be non-blank, and a Nothing summary
            ' counts as insufficient.
            If Not String.IsNullOrWhiteSpace(pa.postalCode) AndAlso Not String.IsNullOrWhiteSpace(pa.town) AndAlso Not String.IsNullOrWhiteSpace(pa.streetName) Then
                contiene = True
            End If
        End If
        Return contiene
    End Function

    ''' <summary>
    ''' Indica si se puede realizar la comprobación de si existe la dirección en la base de datos
    ''' </summary>
    ''' <param name="direccion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function DireccionPostalContieneInformacionSuficiente(ByVal direccion As direcciones) As Boolean
        Dim contiene As Boolean = False
        If direccion IsNot Nothing Then
            ' AndAlso short-circuits left to right, so the CInt conversion is reached only after
            ' the blank, "0" and "00000" checks pass. The municipality code and street text must
            ' also be non-blank.
            If Not String.IsNullOrWhiteSpace(direccion.CodigoPostal) AndAlso Not direccion.CodigoPostal = "0" AndAlso Not direccion.CodigoPostal = "00000" AndAlso CInt(direccion.CodigoPostal) > 0 AndAlso Not String.IsNullOrWhiteSpace(direccion.CodigoMunicipio) AndAlso Not String.IsNullOrWhiteSpace(direccion.Direccion) Then
                contiene = True
            End If
        End If
        Return contiene
    End Function

    ''' <summary>
    ''' Busca la dirección en la BD retornando su idDireccion
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <param name="entidad"></param>
    ''' <param name="pa"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function BuscarSiExisteDireccionEnBD(ByVal bd As gestionseltefenEntities, ByRef entidad As entidades, ByRef pa As RSAvant2.PostalAddressSummary) As String
        Dim encontradaEnBd As String = "" 'vacío si no hay, tiene el idDireccion
        Debug.WriteLine(String.Format("Nº de direcciones: {0}", entidad.direcciones.Count))
        For Each d In entidad.direcciones
            ' Stored addresses lacking postal code, municipality or street are skipped, so
            ' EsLaMismaDireccion only sees rows with those fields filled. pa itself is not checked
            ' here, and its postalCode and town must be non-null because EsLaMismaDireccion trims
            ' them.
            If DireccionPostalContieneInformacionSuficiente(d) Then
                If EsLaMismaDireccion(bd, d, pa) Then
                    encontradaEnBd = CStr(d.idDireccion)
                    ' Exit For keeps the first match when several stored addresses are equal, so
                    ' callers get one id and test the result against an empty string.
                    Exit For
                End If
            End If
        Next
        Return encontradaEnBd
    End Function

    ''' <summary>
    ''' Indica si puesta la dirección Postal, ya existe en la Base de Datos
    ''' </summary>
    ''' <param name="direccion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function EsLaMismaDireccion(ByVal bd As gestionseltefenEntities, ByVal direccion As direcciones, ByVal pa As PostalAddressSummary) As Boolean
        Dim mismaDireccion As Boolean = True
        ' Debug.WriteLine is conditional on the DEBUG symbol, so these lines, including the
        ' ObTieneMunicipio calls in their arguments, run only in debug builds.
        Debug.WriteLine(direccion.CodigoPostal.Trim)
        Debug.WriteLine(pa.postalCode.Trim)
        Debug.WriteLine(bd.ObTieneMunicipio(direccion.CodigoPostal.Trim, direccion.municipios.Nombre.ToUpper.Trim))
        Debug.WriteLine(bd.ObTieneMunicipio(pa.postalCode.Trim, pa.town.Trim))
        Debug.WriteLine(direccion.Direccion.ToUpper.Trim)
        Debug.WriteLine(ComponerDireccionSinPoblacion(pa))
        ' Checks run cheapest first: postal codes are compared exactly after trimming, and
        ' ObTieneMunicipio is queried only when they agree. The stored side passes the
        ' municipality name upper-cased, while the summary's town is passed as given.
        If direccion.CodigoPostal.Trim <> pa.postalCode.Trim Then
            mismaDireccion = False
        ElseIf bd.ObTieneMunicipio(direccion.CodigoPostal.Trim, direccion.municipios.Nombre.ToUpper.Trim) <> bd.ObTieneMunicipio(pa.postalCode.Trim, pa.town.Trim) Then
            mismaDireccion = False
        ElseIf direccion.Direccion.ToUpper.Trim <> ComponerDireccionSinPoblacion(pa) Then
            mismaDireccion = False
        End If
        Return mismaDireccion
    End Function

    Public Shared Function XmlDeserializeFromString(ByVal objectData As String, ByVal type As Type) As Object
        ' Line feeds and tabs are removed everywhere, including inside element text, before
        ' parsing, while carriage returns stay. The caller casts the returned Object to the
        ' requested type.
        objectData = objectData.Replace(vbLf, String.Empty)
        objectData = objectData.Replace(vbTab, String.Empty)
        Dim serializer As XmlSerializer = New XmlSerializer(type)
        Dim result As Object

        Using reader As TextReader = New StringReader(objectData)
            result = serializer.Deserialize(reader)
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Obtiene el tipo de cobro según un valor numérico con la base de datos de EIAV1
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <param name="num"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerTipoCobro(ByVal bd As gestionseltefenEntities, ByVal num As Integer) As Object
        Dim id As Object = Nothing
        Dim codigoCobro As String = Nothing
        ' Example: num 12 selects "TCO.M". For 3, 5 or any unlisted number codigoCobro stays
        ' Nothing, and the lookup still runs with that value.
        Select Case num
            Case 1
                codigoCobro = "TCO.A"
            Case 2
                codigoCobro = "TCO.S"
            Case 4
                codigoCobro = "TCO.T"
            Case 6
                codigoCobro = "TCO.B"
            Case 7
                codigoCobro = "TCO.U"
            Case 12
                codigoCobro = "TCO.M"
            Case 3, 5
        End Select
        ' The ?. operator yields Nothing when no enumeration row matches, so the function returns
        ' either a boxed idEnumeracion or Nothing.
        id = bd.enumeraciones.FirstOrDefault(Function(x) x.Codigo = codigoCobro)?.idEnumeracion
        Return id
    End Function

    ''' <summary>
    ''' Obtiene el tipo de cobro de Avantio
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <param name="periodo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ObtenerTipoCobroAvant(ByVal bd As gestionseltefenEntities, ByVal periodo As String) As Integer?
        Dim id As Object = Nothing
        Dim codigoCobro As String = Nothing
        ' Matching is case-insensitive through ToUpper, and periodo must not be Nothing.
        Select Case periodo.ToUpper
            Case "ANUAL"
                codigoCobro = "TCO.A"
            Case "SEMESTRAL"
                codigoCobro = "TCO.S"
            Case "TRIMESTRAL"
                codigoCobro = "TCO.T"
            Case "MENSUAL"
                codigoCobro = "TCO.M"
            Case "BIMENSUAL"
                codigoCobro = "TCO.B"
            Case "CUATRIMESTRAL"
                codigoCobro = "TCO.C"
            ' Any unrecognised period, including an empty string, falls back to "TCO.U", so every
            ' path here has a code to look up.
            Case Else
                codigoCobro = "TCO.U"
        End Select
        ' Without ?., this lookup needs an enumeration row with the chosen code to exist. The
        ' Object is converted to Integer? on return.
        id = bd.enumeraciones.FirstOrDefault(Function(x) x.Codigo = codigoCobro).idEnumeracion
        Return id
    End Function

    ''' <summary>
    ''' Obtiene el tipo de cobro de Eiac
    ''' </summary>
    ''' <param name="bd"></param>
    ''' <param name="periodo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ObtenerTipoCobroEiac(ByVal bd As gestionseltefenEntities, ByVal periodo As String) As Integer?
        Dim id As Object = Nothing
        Dim codigoCobro As String = Nothing
        ' The two-letter codes must match exactly, including case; any other code gives Nothing.
        Select Case periodo
            Case "AN"
                codigoCobro = "TCO.A"
            Case "SE"
                codigoCobro = "TCO.S"
            Case "TR"
                codigoCobro = "TCO.T"
            Case "BI"
                codigoCobro = "TCO.B"
            Case "UN"
                codigoCobro = "TCO.U"
            Case "ME"
                codigoCobro = "TCO.M"
        End Select
        ' Unlike ObtenerTipoCobroAvant, there is no fallback code and no mapping to "TCO.C", and
        ' ?. returns Nothing when no row matches.
        id = bd.enumeraciones.FirstOrDefault(Function(x) x.Codigo = codigoCobro)?.idEnumeracion
        Return id
    End Function


End Class
