''' <summary>Los datos de una póliza de Avant2 que se importan y se guardan serializados con ella.</summary>
Public Class CodeoscopicV5
    Public Property DatosPoliza As RSAvant2.QuotationSummary
    Public Property DatosPolizaExtendidos As RSAvant2.QuotationSummary
    Public Property DatosPolizaAdditionalInformation As DatosAdicionales
    Public Property DatosEIAC As ProcesosEIAC_V5.EIAC
End Class

Public Class DatosAdicionales
    Public Property userCode As String
End Class
