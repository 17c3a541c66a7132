Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

' Filas de la base de datos de gestión (tablas de esquema.sql). Las navegaciones son Overridable para
' que se carguen de forma diferida.

''' <summary>Fila de la tabla enumeraciones (el nombre enumeraciones a secas es el del espacio de nombres de tsl5).</summary>
Public Class enumeracion
    ''' <summary>
    ''' Rows are looked up by Codigo, as the importer does for TIPFIC.DOCPOL, and referenced
    ''' elsewhere by this id.
    ''' </summary>
    <Key> Public Property idEnumeracion As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
End Class

Public Class municipios
    ''' <summary>
    ''' A string key; ObTieneMunicipio matches its first two characters against the postal code's
    ''' province prefix, together with Nombre.
    ''' </summary>
    <Key> Public Property Codigo As String
    Public Property Nombre As String
End Class

Public Class companias
    <Key> Public Property idCompania As Integer
    Public Property Codigo As String
    Public Property Nombre As String
End Class

Public Class ramos
    <Key> Public Property idRamo As Integer
    Public Property Codigo As String
    Public Property Nombre As String
End Class

Public Class agentes
    <Key> Public Property idAgente As Integer
    Public Property Codigo As String
    Public Property Nombre As String
End Class

Public Class subagentes
    <Key> Public Property idSubagente As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property idAgente As Integer?
    ''' <summary>
    ''' Optional link: idAgente is nullable, so a subagent can exist without an agent.
    ''' </summary>
    <ForeignKey("idAgente")> Public Overridable Property agentes As agentes
End Class

Public Class ficheros
    <Key> Public Property idFichero As Integer
    Public Property idTipo As Integer?
    Public Property NombreFichero As String
    ''' <summary>
    ''' The file's content is kept as raw bytes in the row itself.
    ''' </summary>
    Public Property Fichero As Byte()
    Public Property Descripcion As String
    Public Property Fecha As Date?
    Public Property idAplicacion As Integer?
End Class

Public Class entidades
    <Key> Public Property idEntidad As Integer
    Public Property CIF As String
    Public Property Nombre As String
    Public Property Apellidos As String
    Public Property RazonSocial As String
    Public Property Telefono1 As String
    Public Property Telefono2 As String
    Public Property Email As String
    Public Property idSexo As Integer?
    Public Property FechaNacimiento As Date?
    Public Property FechaExpedicionCarnet As Date?
    Public Property EsClienteSG As Boolean
    Public Property EsClienteSA As Boolean
    Public Property EstadoCivil As String
    ''' <summary>Su dirección postal.</summary>
    Public Property idDireccion As Integer?
    <ForeignKey("idDireccion")> Public Overridable Property direcciones1 As direcciones
    ''' <summary>Todas sus direcciones.</summary>
    <InverseProperty("entidades")> Public Overridable Property direcciones As ICollection(Of direcciones) = New HashSet(Of direcciones)
End Class

Public Class direcciones
    <Key> Public Property idDireccion As Integer
    Public Property idEntidad As Integer?
    Public Property Direccion As String
    Public Property CodigoPostal As String
    ''' <summary>
    ''' String foreign key to municipios.Codigo, the value ObTieneMunicipio returns.
    ''' </summary>
    Public Property CodigoMunicipio As String
    Public Property idTipo As Integer?
    <ForeignKey("idEntidad")> Public Overridable Property entidades As entidades
    <ForeignKey("CodigoMunicipio")> Public Overridable Property municipios As municipios
End Class

Public Class polizassg
    <Key> Public Property idPoliza As Integer
    Public Property NumeroPoliza As String
    ''' <summary>
    ''' These ids have no navigation property here, so EF maps them as plain columns.
    ''' </summary>
    Public Property idDuracion As Integer?
    Public Property idTipoCobro As Integer?
    Public Property idTipoPago As Integer?
    Public Property idOrigenPresupuesto As Integer?
    Public Property idMultitarificador As Integer?
    Public Property idCompania As Integer?
    Public Property idRamo As Integer?
    Public Property idAgente As Integer?
    Public Property idSubagente As Integer?
    Public Property idFichero As Integer?
    Public Property IBAN As String
    Public Property Coberturas As String
    Public Property BienesAsegurados As String
    Public Property Garantias As String
    Public Property Matricula As String
    Public Property FechaAceptacionPresupuesto As Date?
    Public Property FechaAlta As Date?
    Public Property FechaModificacion As Date?
    Public Property FechaEnvioCompania As Date?
    Public Property FechaEfecto As Date?
    Public Property FechaVencimiento As Date?
    ''' <summary>
    ''' idTipoCobro refers to a row of the enumeraciones table.
    ''' </summary>
    <ForeignKey("idTipoCobro")> Public Overridable Property enumeraciones1 As enumeracion
    <ForeignKey("idCompania")> Public Overridable Property companias As companias
    <ForeignKey("idRamo")> Public Overridable Property ramos As ramos
    <ForeignKey("idAgente")> Public Overridable Property agentes As agentes
    <ForeignKey("idSubagente")> Public Overridable Property subagentes As subagentes
    <ForeignKey("idFichero")> Public Overridable Property ficheros As ficheros
    ''' <summary>
    ''' Both collections start empty so rows can be added before the policy is saved;
    ''' GeneraDocumentosASolicitar adds its pending documents to the second.
    ''' </summary>
    Public Overridable Property entidadespolizas As ICollection(Of entidadespolizas) = New HashSet(Of entidadespolizas)
    Public Overridable Property documentospolizassg As ICollection(Of documentospolizassg) = New HashSet(Of documentospolizassg)
End Class

Public Class entidadespolizas
    <Key> Public Property idEntidadPoliza As Integer
    ''' <summary>
    ''' Policy and entity are required on every link row, while the address is optional.
    ''' </summary>
    Public Property idPoliza As Integer
    Public Property idEntidad As Integer
    Public Property idDireccion As Integer?
    ''' <summary>
    ''' The role flags are independent, so one row can make the same entity both tomador and pagador
    ''' of a policy.
    ''' </summary>
    Public Property EsTomador As Boolean
    Public Property EsPagador As Boolean
    Public Property EsPropietario As Boolean
    Public Property EsConductorHabitual As Boolean
    Public Property EsConductorOcasional As Boolean
    ''' <summary>
    ''' Contact details held per link, apart from those of the entity itself.
    ''' </summary>
    Public Property Telefono1 As String
    Public Property Telefono2 As String
    Public Property Email As String
    <ForeignKey("idPoliza")> Public Overridable Property polizassg As polizassg
    <ForeignKey("idEntidad")> Public Overridable Property entidades As entidades
    <ForeignKey("idDireccion")> Public Overridable Property direcciones As direcciones
End Class

Public Class documentosasolicitar
    <Key> Public Property idDocumentoASolicitar As Integer
    ''' <summary>
    ''' Matched against polizassg.idRamo to choose the documents a policy of that ramo needs.
    ''' </summary>
    Public Property idRamo As Integer
    Public Property idTipo As Integer
    Public Property Descripcion As String
End Class

Public Class cuentascorreo
    <Key> Public Property idCuentaCorreo As Integer
    ''' <summary>
    ''' Utilidades stores its notices under the account whose Codigo is DEFECTO.
    ''' </summary>
    Public Property Codigo As String
End Class
