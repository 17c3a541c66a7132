Namespace Enumeraciones

    ''' <summary>Nivel de una entrada de log.</summary>
    Public Enum TipoLog
        DEBUG
        Depuracion
        Diagnostico
        Info_Local
        Info_Desarrollador
        INFORMACION
        INFORMACION_BUENA
        Proceso
        [ERROR]
        Errores
        Error_Excepcion
        Excepcion
    End Enum

End Namespace
