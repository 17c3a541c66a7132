Imports System.IO
Imports tsl5.Enumeraciones

''' <summary>
''' Registro de la aplicación en la carpeta de la variable de entorno SELTEFEN_LOGS (la carpeta temporal
''' del sistema si no está), y correos de aviso de las importaciones de Avant2.
''' </summary>
Public NotInheritable Class Utilidades

    ''' <summary>
    ''' Fixed sender and recipient of the notice mails built below.
    ''' </summary>
    Private Const REMITENTE As String = "emisor@correduria.example"
    Private Const DESTINATARIO As String = "administracion@correduria.example"
    ''' <summary>
    ''' One shared lock serialises file writes from threads of this process; it does not coordinate
    ''' with other processes.
    ''' </summary>
    Private Shared ReadOnly cerrojo As New Object

    Private Shared Function CarpetaLogs() As String
        Dim carpeta As String = Environment.GetEnvironmentVariable("SELTEFEN_LOGS")
        If String.IsNullOrWhiteSpace(carpeta) Then carpeta = Path.Combine(Path.GetTempPath(), "seltefen-logs")
        ' CreateDirectory does nothing when the folder exists, so it can run before every write.
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    ''' <summary>Añade una línea al log de nombre dado.</summary>
    Public Shared Sub AñadeLogNombre(nombre As String, tipo As TipoLog, titulo As String, Optional mensaje As String = "",
                                     Optional enviarCorreo As Boolean = False, Optional destinatarioCorreo As String = "",
                                     Optional destacar As Boolean = False, Optional ex As Exception = Nothing)
        ' Each line is the timestamp, the level in brackets and the title, then the message and
        ' the exception's ToString (which includes the stack trace) when given.
        Dim linea As String = $"{Now:yyyy-MM-dd HH:mm:ss} [{tipo}] {titulo}"
        If Not String.IsNullOrEmpty(mensaje) Then linea &= $" — {mensaje}"
        If ex IsNot Nothing Then linea &= $" — {ex}"
        SyncLock cerrojo
            File.AppendAllText(Path.Combine(CarpetaLogs(), nombre & ".log"), linea & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>Añade una línea al log y guarda el texto en el fichero de nombre dado, junto al log.</summary>
    Public Shared Sub AñadeLogNombreConFicheroTexto(nombre As String, tipo As TipoLog, mensaje As String, nombreFichero As String, texto As String,
                                                    Optional enviarCorreo As Boolean = False, Optional destinatarioCorreo As String = "",
                                                    Optional destacar As Boolean = False, Optional ex As Exception = Nothing)
        ' The log line's title is mensaje and its message is the file name, so the log points to
        ' the text saved next to it.
        AñadeLogNombre(nombre, tipo, mensaje, nombreFichero, enviarCorreo, destinatarioCorreo, destacar, ex)
        SyncLock cerrojo
            ' WriteAllText replaces any earlier file of the same name.
            File.WriteAllText(Path.Combine(CarpetaLogs(), nombreFichero), texto)
        End SyncLock
    End Sub

    Public Shared Sub GenerarRegistroCorreoAvant2IncorporacionParcial(bd As gestionseltefenEntities, poliza As polizassg, quotationId As String)
        ' The QuotationID in the body identifies the quotation at its origin; GeneraRegistroCorreo
        ' saves at once, committing any other pending changes in bd.
        correos.GeneraRegistroCorreo(bd, $"Avant2: incorporación parcial de la póliza {poliza.NumeroPoliza}",
            $"La póliza nº {poliza.NumeroPoliza} (QuotationID {quotationId}) se ha incorporado desde Avant2 con los datos mínimos. Hay que completarla.",
            CuentaPorDefecto(bd), REMITENTE, DESTINATARIO)
    End Sub

    Public Shared Sub GenerarRegistroCorreoAvant2Agente3(bd As gestionseltefenEntities, poliza As polizassg, quotationId As String, codigoSubagente As String)
        ' The body puts the unmatched subagent code between quotes, so an empty code still shows
        ' as ''.
        correos.GeneraRegistroCorreo(bd, $"Avant2: póliza {poliza.NumeroPoliza} incorporada al agente 3",
            $"No se pudo identificar al usuario que dio de alta la póliza nº {poliza.NumeroPoliza} (QuotationID {quotationId}, código de subagente '{codigoSubagente}'). Se ha incorporado al agente 3.",
            CuentaPorDefecto(bd), REMITENTE, DESTINATARIO)
    End Sub

    Private Shared Function CuentaPorDefecto(bd As gestionseltefenEntities) As cuentascorreo
        ' First throws when no account has Codigo DEFECTO, so neither notice can be stored without
        ' it.
        Return bd.cuentascorreo.First(Function(x) x.Codigo = "DEFECTO")
    End Function

End Class
