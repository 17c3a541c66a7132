Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class documentospolizassg
    <Key> Public Property idDocumentoPoliza As Integer
    Public Property idPoliza As Integer?
    Public Property idFichero As Integer?
    Public Property idDocumentoASolicitar As Integer?
    Public Property Descripcion As String
    Public Property Fecha As Date?
    Public Property FechaComprobacion As Date?
    ''' <summary>
    ''' Each navigation's ForeignKey names the nullable id above it, so a document may lack a
    ''' policy, a file or a requested-document link.
    ''' </summary>
    <ForeignKey("idPoliza")> Public Overridable Property polizassg As polizassg
    <ForeignKey("idFichero")> Public Overridable Property ficheros As ficheros
    <ForeignKey("idDocumentoASolicitar")> Public Overridable Property documentosasolicitar As documentosasolicitar

    ''' <summary>
    ''' Añade a la póliza, pendiente de fichero, cada documento a solicitar de su ramo que aún no tiene.
    ''' </summary>
    Public Shared Sub GeneraDocumentosASolicitar(bd As gestionseltefenEntities, poliza As polizassg, Optional usuario As Object = Nothing)
        ' ToList runs the query once before the loop, so no reader stays open while Any below may
        ' lazy-load the policy's documents.
        For Each solicitado In bd.documentosasolicitar.Where(Function(x) x.idRamo = poliza.idRamo).ToList()
            ' Matching goes through the navigation, not the id, so rows added by an earlier
            ' unsaved call are recognised too and a second call adds no duplicates; rows without a
            ' link are passed over.
            If Not poliza.documentospolizassg.Any(Function(d) d.documentosasolicitar IsNot Nothing AndAlso d.documentosasolicitar.idDocumentoASolicitar = solicitado.idDocumentoASolicitar) Then
                ' The new row has no file yet and is only attached to the policy; it is written
                ' when the caller saves the context.
                poliza.documentospolizassg.Add(New documentospolizassg With {
                    .documentosasolicitar = solicitado,
                    .Descripcion = solicitado.Descripcion,
                    .Fecha = Now})
            End If
        Next
    End Sub
End Class

Public Class correos
    <Key> Public Property idCorreo As Integer
    Public Property idCuentaCorreo As Integer?
    Public Property Asunto As String
    Public Property Cuerpo As String
    Public Property Remitente As String
    Public Property Destinatario As String
    Public Property Copia As String
    Public Property Fecha As Date?
    Public Property Enviado As Boolean
    <ForeignKey("idCuentaCorreo")> Public Overridable Property cuentascorreo As cuentascorreo

    ''' <summary>Guarda un correo pendiente de envío desde la cuenta dada.</summary>
    Public Shared Function GeneraRegistroCorreo(bd As gestionseltefenEntities, asunto As String, cuerpo As String, cuenta As cuentascorreo,
                                                remitente As String, destinatario As String, Optional copia As String = "",
                                                Optional adjuntos As Object = Nothing, Optional esHtml As Boolean = False,
                                                Optional copiaOculta As String = "") As correos
        ' Enviado starts False, so the mail is stored as pending.
        Dim correo As New correos With {
            .cuentascorreo = cuenta, .Asunto = asunto, .Cuerpo = cuerpo, .Remitente = remitente,
            .Destinatario = destinatario, .Copia = copia, .Fecha = Now, .Enviado = False}
        ' Saving here commits the new mail together with every other pending change in bd.
        bd.correos.Add(correo)
        bd.SaveChanges()
        Return correo
    End Function
End Class
