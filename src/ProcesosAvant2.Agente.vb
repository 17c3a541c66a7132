Imports bdGestionSeltefen
Imports tsl5.Enumeraciones

Partial Public Class ProcesosAvant2

    ''' <summary>
    ''' Busca el agente por el usuario de Avant2 (sin el prefijo "AV") y el subagente por su código. Sin
    ''' agente se toma el del subagente, y si nada lo identifica, el agente "3".
    ''' </summary>
    Private Shared Sub ObtenerAgente(bd As gestionseltefenEntities, codigoAgente As String, codigoSubagente As String, quotationId As String, ByRef agente As agentes, ByRef subagente As subagentes)
        Dim codigo As String = LimpiarID(codigoAgente)
        agente = Nothing
        subagente = Nothing
        If Not String.IsNullOrWhiteSpace(codigo) Then
            codigo = codigo.Trim
            agente = bd.agentes.FirstOrDefault(Function(x) x.Codigo = codigo)
        End If
        If Not String.IsNullOrWhiteSpace(codigoSubagente) Then
            Dim codigoSub As String = codigoSubagente.Trim
            subagente = bd.subagentes.FirstOrDefault(Function(x) x.Codigo = codigoSub)
        End If
        If agente Is Nothing AndAlso subagente IsNot Nothing Then agente = subagente.agentes
        If agente Is Nothing Then
            agente = bd.agentes.First(Function(x) x.Codigo = "3")
            Utilidades.AñadeLogNombre("Avant2", TipoLog.INFORMACION, "Agente no identificado; se usa el agente 3.", $"Usuario: `{codigoAgente}`. Subagente: `{codigoSubagente}`. QuotationID: `{quotationId}`")
        End If
    End Sub

End Class
