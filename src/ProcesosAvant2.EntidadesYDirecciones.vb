Imports System.Data.SqlClient
Imports System.Data.Objects
Imports System.Text
Imports tsl5
Imports tsl5.Extensiones.StringExtensions
Imports tsl5.Enumeraciones
Imports bdGestionSeltefen

Partial Public Class ProcesosAvant2

    ''' <summary>
    ''' Fills only the blank fields of entidad from person; values already stored are kept. The
    ''' exceptions are EsClienteSG, which is always set to True, and EstadoCivil, which is always
    ''' overwritten. Text fields end up upper-cased and trimmed.
    ''' </summary>
    Public Shared Function ProcesarEntidad(bd As gestionseltefenEntities, ByRef entidad As entidades, person As bdGestionSeltefen.RSAvant2.PersonSummary) As entidades
        Utilidades.AñadeLogNombre("Avant2", Enumeraciones.TipoLog.DEBUG, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.ObtenerEntidad()`.")

        '* NOTICIAS: vamos a machacar los datos de nombre, apellidos y razon social si están vacíos o no existen.
        '           Hay que tener en cuenta que cuando llegan estos datos deberían estar siempre rellenos, siendo los nombres de empresa
        '           los que llegarían con nombres únicamente, ya que los apellidos son el CIF.
        entidad.CIF = ( _
            If(String.IsNullOrWhiteSpace(entidad.CIF), _
                person.identification, _
                entidad.CIF _
            )).ToUpper().Trim()
        ' No null guard here, so person.name must not be Nothing whenever the stored Nombre is
        ' blank, or ToUpper throws.
        entidad.Nombre = ( _
            If(String.IsNullOrWhiteSpace(entidad.Nombre), _
                person.name, _
                entidad.Nombre _
            )).ToUpper().Trim()
        ' The two surnames are joined by a space and then trimmed, so a missing second surname
        ' leaves no trailing space: "APELLIDO1" + " " + "" gives "APELLIDO1".
        entidad.Apellidos = ( _
            If(String.IsNullOrWhiteSpace(entidad.Apellidos), _
                   person.firstSurname + " " + person.secondSurname, _
                   entidad.Apellidos _
            )).ToUpper().Trim()

        ' Must run after Nombre and Apellidos because it reads their updated values. Apellidos
        ' "APELLIDO1 APELLIDO2" and Nombre "NOMBRE" give "APELLIDO1 APELLIDO2, NOMBRE".
        entidad.RazonSocial = ( _
            If(String.IsNullOrWhiteSpace(entidad.RazonSocial), _
                entidad.Apellidos + ", " + entidad.Nombre, _
                entidad.RazonSocial _
            )).ToUpper().Trim()

        ' Unlike names, phones are not upper-cased, and email is lower-cased.
        entidad.Telefono1 = If(String.IsNullOrWhiteSpace(entidad.Telefono1), NothingAVacio(person.mainPhone).Trim(), NothingAVacio(entidad.Telefono1).Trim())
        entidad.Telefono2 = If(String.IsNullOrWhiteSpace(entidad.Telefono2), NothingAVacio(person.otherPhone).Trim(), NothingAVacio(entidad.Telefono2).Trim())
        entidad.Email = NothingAVacio(If(String.IsNullOrWhiteSpace(entidad.Email), person.email, entidad.Email)).ToLower().Trim()

        'sexo
        If Not entidad.idSexo.HasValue Then
            ' Gender is compared case-insensitively against "hombre" and "mujer". Nothing or any
            ' other value maps to SEXO.SININFORMAR. First throws if the code is not present in
            ' enumeraciones.
            If person.gender Is Nothing Then
                entidad.idSexo = bd.enumeraciones.First(Function(x) x.Codigo = "SEXO.SININFORMAR").idEnumeracion
            Else
                If person.gender.ToLower() = "hombre" Then
                    entidad.idSexo = bd.enumeraciones.First(Function(x) x.Codigo = "SEXO.HOMBRE").idEnumeracion
                ElseIf person.gender.ToLower() = "mujer" Then
                    entidad.idSexo = bd.enumeraciones.First(Function(x) x.Codigo = "SEXO.MUJER").idEnumeracion
                Else
                    entidad.idSexo = bd.enumeraciones.First(Function(x) x.Codigo = "SEXO.SININFORMAR").idEnumeracion
                End If
            End If
        End If
        ' Both dates are taken from person only when the stored date has no value.
        entidad.FechaNacimiento = If(Not entidad.FechaNacimiento.HasValue, person.birthDate, entidad.FechaNacimiento)
        entidad.FechaExpedicionCarnet = If(Not entidad.FechaExpedicionCarnet.HasValue, person.permissionDate, entidad.FechaExpedicionCarnet)
        entidad.EsClienteSG = True
        ''Siempre que venga por Avant siendo logica la primera vez a false ¿Luego al volver a Avant puede ser cliente de SA?
        entidad.EsClienteSA = If(entidad.EsClienteSA, entidad.EsClienteSA, entidad.EsClienteSA)
        ' Always replaced, even when person.maritalStatus is Nothing.
        entidad.EstadoCivil = person.maritalStatus

        ' Only a new entity (id 0) is added and saved here. Changes to an existing one stay
        ' pending in the context until some later SaveChanges.
        If entidad.idEntidad = 0 Then
            bd.AddToentidades(entidad)
            bd.SaveChanges()
        End If
        Utilidades.AñadeLogNombre("Avant2", Enumeraciones.TipoLog.DEBUG, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.ObtenerEntidad()`.")
        Return entidad
    End Function

    ''' <param name="entidad">Hay que especificarlo por referencia ya que es posible que haya que hacer un SaveChanges en bd.</param>
    ''' <param name="sDescripcionPersona">El valor. Ej: Conductor habitual 3, Conductor ocasional 4.</param>
    ''' <param name="person">La información del tercero en su Id de aplicación Avant2</param>
    ''' <param name="poliza">La poliza en la que está metida la persona involucrada. Sólo se usa por si hay un error meterlo en la descripcion y poder buscar en Servicio_Gestion por descripcion.</param>
    ''' <param name="sQuotationID">Para facilitar la depuración en caso de error por ser el global del sistema el QuotationID es conveniente externalizarlo.</param>
    ''' <param name="sNumPoliza">Lo mismo que el QuotationID. El número de póliza provisional o definitivo. Según en el momento se esté insertando o actualizando.</param>
    Public Shared Function ProcesarDireccionPostal(bd As gestionseltefenEntities, ByRef entidad As entidades, sDescripcionPersona As String, person As bdGestionSeltefen.RSAvant2.PersonSummary, poliza As bdGestionSeltefen.polizassg, sQuotationID As String, sNumPoliza As String) As direcciones
        ' Returns the postal address now linked to entidad as direcciones1, or logs an
        ' informational message when there is no usable address.
        Utilidades.AñadeLogNombre("Avant2", Enumeraciones.TipoLog.DEBUG, "Inicio método `Servicio_Gestion_Seltefen.ProcesosAvant2.ProcesarDireccionPostal()`.")
        Dim dirPostal As direcciones
        Dim sError As String = ""
        Dim sAplicacion As String = "Avant2"

        ' The "Error#1" and "Error#2" prefixes select the log texts further down, so they must
        ' stay in step with the StartsWith checks.
        If person.postalAddress Is Nothing Then
            sError = "Error#1 No hay postalAddress"
        Else
            If Not DireccionPostalContieneInformacionSuficiente(person.postalAddress) Then
                sError = "Error#2 postalAddress no contiene información suficiente"
            Else
                Dim sDireccionOrigen As String = BuscarSiExisteDireccionEnBD(bd, entidad, person.postalAddress)
                If Not String.IsNullOrWhiteSpace(sDireccionOrigen) Then
                    ' The stored address whose idDireccion BuscarSiExisteDireccionEnBD returned is
                    ' compared with the text ComponerDireccionSinPoblacion builds. The match ignores
                    ' case and all spaces, so "Calle Mayor , 5, piso 2" matches "CALLE MAYOR,5,PISO 2".
                    dirPostal = entidad.direcciones.Where(Function(x) CStr(x.idDireccion) = sDireccionOrigen).OrderByDescending(Function(x) x.idDireccion).FirstOrDefault()
                    '* = como tenemos que cojer la última dirección, es la única que compararemos.
                    If dirPostal.Direccion.ToUpper().Trim().Replace(" ", "") = ComponerDireccionSinPoblacion(person.postalAddress).Replace(" ", "") Then
                        '* Hay que guardarla porque posiblemente le vengan otros datos y necesitamos mantenerla actualizada.
                        dirPostal.Direccion = ComponerDireccionSinPoblacion(person.postalAddress)
                        ' The matched address is rewritten with the full detail (block, floor,
                        ' door...) and becomes the entity's postal address. If the comparison
                        ' fails, nothing is changed or saved.
                        entidad.direcciones1 = dirPostal
                        bd.SaveChanges()
                    End If
                Else
                    ' The postal code is stored as received, but trimmed values are used for the
                    ' municipality lookup. postalCode and town must not be Nothing or Trim throws.
                    dirPostal = New direcciones
                    dirPostal.Direccion = ComponerDireccionSinPoblacion(person.postalAddress)
                    dirPostal.entidades = entidad
                    dirPostal.CodigoPostal = person.postalAddress.postalCode
                    dirPostal.CodigoMunicipio = bd.ObTieneMunicipio(person.postalAddress.postalCode.Trim(), person.postalAddress.town.Trim())
                    dirPostal.idTipo = bd.enumeraciones.FirstOrDefault(Function(x) x.Codigo = "TIPDIR.CORREO").idEnumeracion
                    '* Para ver qué nos llegan
                    Debug.WriteLine("================")
                    Debug.WriteLine("Número de póliza: {0}, QuotationID: {1}", sNumPoliza, sQuotationID)
                    ' {0} is the line break; {1} to {3} are the values.
                    Debug.WriteLine("Código postal: {1}{0}Código municipio: {2}{0}Dirección: {3}", vbCrLf, dirPostal.CodigoPostal, dirPostal.CodigoMunicipio, dirPostal.Direccion)
                    Debug.WriteLine("================")
                    bd.AddTodirecciones(dirPostal)
                    entidad.direcciones1 = dirPostal
                    '* Aunque es posible que en el Partial Class ProcesosAvant se tenga que hacer un savechanges porque una entidad
                    '* puede llegar varias veces en la misma póliza y necesitaríamos tener en cuenta la que está en BD y la nueva que está
                    '* en Local.
                    bd.SaveChanges()
                End If
            End If
        End If

        ' An empty sError with no address falls through to the generic "Error no especificado"
        ' texts.
        If Not String.IsNullOrWhiteSpace(sError) OrElse dirPostal Is Nothing Then
            Dim sLogTextoTitulo As String = ""
            Dim sLogTextoMensaje As String = ""
            Dim sLogMensajeUsuarioTitulo As String = ""
            Dim sLogMensajeUsuarioMensaje As String = ""
            If sError.StartsWith("Error#1") Then
                sLogTextoTitulo = String.Format("{0}: No ha llegado la dirección postal del {1}", sAplicacion, sDescripcionPersona)
                sLogTextoMensaje = String.Format("{0}: No ha llegado la dirección postal del {1} en la poliza nº {2} con número de presupuesto en Avant2 {3}", sAplicacion, sDescripcionPersona, sNumPoliza, sQuotationID)
                sLogMensajeUsuarioTitulo = String.Format("No ha llegado la dirección postal del {0}.", sDescripcionPersona)
                sLogMensajeUsuarioMensaje = String.Format("No ha llegado la dirección postal del {0}. Nº de póliza: `{1}`. QuotationID: `{2}`", sDescripcionPersona, sNumPoliza, sQuotationID)
            ElseIf sError.StartsWith("Error#2") Then
                sLogTextoTitulo = String.Format("{0}: No hay información suficiente en la dirección postal del {1}", sAplicacion, sDescripcionPersona)
                sLogTextoMensaje = String.Format("{0}: No hay información suficiente en la dirección postal del {1} en la poliza nº {2} con número de presupuesto en Avant2 {3}", sAplicacion, sDescripcionPersona, sNumPoliza, sQuotationID)
                sLogMensajeUsuarioTitulo = String.Format("No hay información suficiente en la dirección postal del {0}.", sDescripcionPersona)
                sLogMensajeUsuarioMensaje = String.Format("No hay información suficiente en la dirección postal del {0}. Nº de póliza: `{1}`. QuotationID: `{2}`", sDescripcionPersona, sNumPoliza, sQuotationID)
            Else
                sLogTextoTitulo = String.Format("{0}: Error con la dirección postal del {1}", sAplicacion, sDescripcionPersona)
                sLogTextoMensaje = String.Format("{0}: Error con la dirección postal del {1} en la poliza nº {2} con número de presupuesto en Avant2 {3}", sAplicacion, sDescripcionPersona, sNumPoliza, sQuotationID)
                sLogMensajeUsuarioTitulo = String.Format("Error no especificado con la dirección postal del {0}.", sDescripcionPersona)
                sLogMensajeUsuarioMensaje = String.Format("Error no especificado con la dirección postal del {0}. Nº de póliza: `{1}`. QuotationID: `{2}`", sDescripcionPersona, sNumPoliza, sQuotationID)
            End If
            ' Logged at INFORMACION level, and only the user-facing title and message are passed.
            Utilidades.AñadeLogNombre(sAplicacion, Enumeraciones.TipoLog.INFORMACION, sLogMensajeUsuarioTitulo, sLogMensajeUsuarioMensaje, False, "", True, Nothing)
        End If

        Utilidades.AñadeLogNombre(sAplicacion, Enumeraciones.TipoLog.DEBUG, "Fin método `Servicio_Gestion_Seltefen.ProcesosAvant2.ProcesarDireccionPostal()`.")
        Return dirPostal

    End Function


    ''' <summary>
    ''' Esta función se utiliza para grabar una dirección correctamenete sin añadirle el código de postal y la población. Se utiliza para el insert y la comparación.
    ''' </summary>
    Public Shared Function ComponerDireccionSinPoblacion(ByRef pa As bdGestionSeltefen.RSAvant2.PostalAddressSummary) As String
        ' Builds "TYPE NAME, number[, bloque X][, escalera X][, piso X][, puerta X][, rest]" in
        ' upper case. For example, CALLE / MAYOR / 0 / piso 2 / puerta B gives "CALLE MAYOR, S/N,
        ' PISO 2, PUERTA B". Commas are stripped from type and name so the only comma before the
        ' number is the separator the comparison in ProcesarDireccionPostal expects. A blank type
        ' leaves a leading space that the final Trim removes.
        Dim dDireccion As New StringBuilder

        dDireccion.AppendFormat("{0} {1}", _
                                      NothingAVacio(pa.streetType).Replace(",", "").Trim(), _
                                      NothingAVacio(pa.streetName).Replace(",", "").Trim() _
                                     )
        If Not String.IsNullOrWhiteSpace(pa.number) Then
            ' Only the exact text "0" becomes "S/N". This writes back into pa, so the caller's
            ' object keeps "S/N" afterwards.
            If pa.number = "0" Then
                pa.number = "S/N"
            End If
            dDireccion.AppendFormat(", {0}", _
                NothingAVacio(pa.number).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(pa.block) Then
            dDireccion.AppendFormat(", bloque {0}", _
                    NothingAVacio(pa.block).Trim() _
                    )
        End If
        If Not String.IsNullOrWhiteSpace(pa.stairs) Then
            dDireccion.AppendFormat(", escalera {0}", _
                NothingAVacio(pa.stairs).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(pa.floor) Then
            dDireccion.AppendFormat(", piso {0}", _
                NothingAVacio(pa.floor).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(pa.door) Then
            dDireccion.AppendFormat(", puerta {0}", _
                    NothingAVacio(pa.door).Trim() _
                    )
        End If
        If Not String.IsNullOrWhiteSpace(pa.rest) Then
            dDireccion.AppendFormat(", {0}", _
                NothingAVacio(pa.rest).Trim() _
                )
        End If
        Return dDireccion.ToString().ToUpper().Trim()
    End Function

    ''' <summary>
    ''' Same layout as ComponerDireccionSinPoblacion, followed by postal code and town. It also
    ''' rewrites a number of "0" to "S/N" in pa.
    ''' </summary>
    Public Shared Function ComponerDireccionConPoblacion(ByRef pa As bdGestionSeltefen.RSAvant2.PostalAddressSummary) As String
        Dim bHayCodigoPostal As Boolean = False
        Dim dDireccion As New StringBuilder

        dDireccion.AppendFormat("{0} {1}", _
                                      NothingAVacio(pa.streetType).Replace(",", "").Trim(), _
                                      NothingAVacio(pa.streetName).Replace(",", "").Trim() _
                                     )
        If Not String.IsNullOrWhiteSpace(pa.number) Then
            If pa.number = "0" Then
                pa.number = "S/N"
            End If
            dDireccion.AppendFormat(", {0}", _
                NothingAVacio(pa.number).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(pa.block) Then
            dDireccion.AppendFormat(", bloque {0}", _
                    NothingAVacio(pa.block).Trim() _
                    )
        End If
        If Not String.IsNullOrWhiteSpace(pa.stairs) Then
            dDireccion.AppendFormat(", escalera {0}", _
                NothingAVacio(pa.stairs).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(pa.floor) Then
            dDireccion.AppendFormat(", piso {0}", _
                NothingAVacio(pa.floor).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(pa.door) Then
            dDireccion.AppendFormat(", puerta {0}", _
                    NothingAVacio(pa.door).Trim() _
                    )
        End If
        If Not String.IsNullOrWhiteSpace(pa.rest) Then
            dDireccion.AppendFormat(", {0}", _
                NothingAVacio(pa.rest).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(pa.postalCode) Then
            dDireccion.AppendFormat(", {0}", _
                NothingAVacio(pa.postalCode).Trim() _
            )
            bHayCodigoPostal = True
        End If
        If Not String.IsNullOrWhiteSpace(pa.town) Then
            ' With a postal code the town follows it after a space ("..., 28001 MADRID"); without
            ' one it follows a comma ("..., MADRID").
            If bHayCodigoPostal Then
                dDireccion.AppendFormat(" {0}", _
                    NothingAVacio(pa.town).Trim() _
                    )
            Else
                dDireccion.AppendFormat(", {0}", _
                    NothingAVacio(pa.town).Trim() _
                    )
            End If
        End If
        Return dDireccion.ToString().ToUpper().Trim()
    End Function

    ''' <summary>
    ''' Es posible que llegue mas de una vez en las coberturas una dirección, esto hay que contralarlo.
    ''' </summary>
    Public Shared Function ComponerDireccionSinPoblacionDesdeXElementAddress(ByRef address As XElement) As String
        Dim bHayCodigoPostal As Boolean = False
        Dim dDireccion As New StringBuilder

        ' The ... axis searches descendants at any depth, and .Value reads the first match or
        ' Nothing when there is none. A number of "0" is rewritten to "S/N" inside the caller's
        ' XML tree.
        dDireccion.AppendFormat("{0} {1}", _
                                      NothingAVacio(address...<streetType>.Value).Replace(",", "").Trim(), _
                                      NothingAVacio(address...<streetName>.Value).Replace(",", "").Trim() _
                                     )
        If Not String.IsNullOrWhiteSpace(address...<number>.Value) Then
            If address...<number>.Value = "0" Then
                address...<number>.Value = "S/N"
            End If
            dDireccion.AppendFormat(", {0}", _
                NothingAVacio(address...<number>.Value).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(address...<block>.Value) Then
            dDireccion.AppendFormat(", bloque {0}", _
                    NothingAVacio(address...<block>.Value).Trim() _
                    )
        End If
        If Not String.IsNullOrWhiteSpace(address...<stairs>.Value) Then
            dDireccion.AppendFormat(", escalera {0}", _
                NothingAVacio(address...<stairs>.Value).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(address...<floor>.Value) Then
            dDireccion.AppendFormat(", piso {0}", _
                NothingAVacio(address...<floor>.Value).Trim() _
                )
        End If
        If Not String.IsNullOrWhiteSpace(address...<door>.Value) Then
            dDireccion.AppendFormat(", puerta {0}", _
                    NothingAVacio(address...<door>.Value).Trim() _
                    )
        End If
        If Not String.IsNullOrWhiteSpace(address...<rest>.Value) Then
            dDireccion.AppendFormat(", {0}", _
                NothingAVacio(address...<rest>.Value).Trim() _
                )
        End If

        Return dDireccion.ToString().ToUpper().Trim()
    End Function
End Class
