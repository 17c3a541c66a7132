Namespace Enumeraciones

    ''' <summary>Nivel de una entrada de log.</summary>
    Public Enum TipoLog
        DEBUG
        INFORMACION
        INFORMACION_BUENA
        [ERROR]
        EXCEPCION
    End Enum

End Namespace
