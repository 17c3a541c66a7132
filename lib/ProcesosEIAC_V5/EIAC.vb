Imports System.Xml.Serialization

' Clases XML del documento EIAC v5 que devuelve exportPoliciesData, con los elementos que lee la
' importación de pólizas. El documento llega sin espacio de nombres tras EliminarNamespacesCodeoscopic.

<XmlRoot("EIAC")>
Public Class EIAC
    Public Property Cabecera As n_tipo_cabecera
    Public Property Objetos As n_tipo_objetos
End Class

Public Class n_tipo_cabecera
    Public Property DatosProcesos As n_tipo_datosprocesos
End Class

Public Class n_tipo_datosprocesos
    ''' <summary>
    ''' Maps the Procesos element onto Item; a single occurrence is read.
    ''' </summary>
    <XmlElement("Procesos")>
    Public Property Item As n_tipo_detalleproceso
End Class

Public Class n_tipo_detalleproceso
    ''' <summary>
    ''' Repeated DetalleProceso elements sit directly under Procesos, with no wrapper element.
    ''' </summary>
    <XmlElement("DetalleProceso")>
    Public Property DetalleProceso As n_tipo_detalleprocesoDetalleProceso()
End Class

''' <summary>
''' With no members, XmlSerializer ignores the children, so only the count of DetalleProceso
''' elements survives.
''' </summary>
Public Class n_tipo_detalleprocesoDetalleProceso
End Class

Public Class n_tipo_objetos
    ''' <summary>
    ''' Each Poliza element becomes a tipo_poliza; the array is typed Object, so readers cast its
    ''' items.
    ''' </summary>
    <XmlElement("Poliza", GetType(tipo_poliza))>
    Public Property Items As Object()
End Class

Public Class tipo_poliza
    ''' <summary>
    ''' OtrosDatos is a wrapper element whose Dato children fill the array.
    ''' </summary>
    <XmlArrayItem("Dato")>
    Public Property OtrosDatos As n_tipo_otrodatoDato()
    Public Property GestionCobro As n_tipo_gestioncobro
    Public Property Fechas As n_tipo_fechas
    Public Property FraccionPago As n_tipo_fraccionpago
    Public Property Tomador As n_tipo_tomador
    <XmlArrayItem("Riesgo")>
    Public Property DatosRiesgos As n_tipo_riesgo()
End Class

Public Class n_tipo_otrodatoDato
    Public Property IdDato As String
    Public Property ValorSubdato As String
End Class

Public Class n_tipo_gestioncobro
    Public Property DatosFormaPago As n_tipo_datosformapago
End Class

Public Class n_tipo_datosformapago
    <XmlElement("Domiciliacion")>
    Public Property Item As n_tipo_domiciliacion
End Class

Public Class n_tipo_domiciliacion
    Public Property Iban As String
End Class

Public Class n_tipo_fechas
    ''' <summary>
    ''' Read as xs:date, with no time part; a missing element leaves the Date default.
    ''' </summary>
    <XmlElement(DataType:="date")>
    Public Property FechaEfectoInicial As Date
    <XmlElement(DataType:="date")>
    Public Property FechaVencimiento As Date
End Class

''' <summary>
''' Element text must match a member name exactly, or deserialization fails.
''' </summary>
Public Enum n_tipo_fraccionpago
    AN
    SE
    TR
    BI
    UN
    ''' <summary>
    ''' Bracketed because Me is a Visual Basic keyword.
    ''' </summary>
    [ME]
End Enum

Public Class n_tipo_tomador
    ''' <summary>
    ''' The element name tells which type Item holds, a physical or a legal person, so readers test
    ''' it with TypeOf.
    ''' </summary>
    <XmlElement("PersonaFisica", GetType(tipo_personafisica)), XmlElement("PersonaJuridica", GetType(tipo_personajuridica))>
    Public Property Item As Object
End Class

Public Class tipo_personafisica
    Public Property IdPersona As String
End Class

Public Class tipo_personajuridica
    Public Property IdPersona As String
End Class

Public Class n_tipo_riesgo
    Public Property DescripcionRiesgo As String
End Class
