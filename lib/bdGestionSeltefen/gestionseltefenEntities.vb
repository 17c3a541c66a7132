Imports System.Runtime.CompilerServices
Imports Microsoft.EntityFrameworkCore

''' <summary>
''' Contexto de la base de datos de gestión (MariaDB), con la cadena de conexión de la variable de entorno
''' SELTEFEN_BD.
''' </summary>
Public Class gestionseltefenEntities
    Inherits DbContext

    Public Property enumeraciones As DbSet(Of enumeracion)
    Public Property polizassg As DbSet(Of polizassg)
    Public Property entidades As DbSet(Of entidades)
    Public Property entidadespolizas As DbSet(Of entidadespolizas)
    Public Property direcciones As DbSet(Of direcciones)
    Public Property municipios As DbSet(Of municipios)
    Public Property companias As DbSet(Of companias)
    Public Property ramos As DbSet(Of ramos)
    Public Property agentes As DbSet(Of agentes)
    Public Property subagentes As DbSet(Of subagentes)
    Public Property ficheros As DbSet(Of ficheros)
    Public Property documentospolizassg As DbSet(Of documentospolizassg)
    Public Property documentosasolicitar As DbSet(Of documentosasolicitar)
    Public Property cuentascorreo As DbSet(Of cuentascorreo)
    Public Property correos As DbSet(Of correos)

    Protected Overrides Sub OnConfiguring(opciones As DbContextOptionsBuilder)
        opciones.UseLazyLoadingProxies().UseMySql(Environment.GetEnvironmentVariable("SELTEFEN_BD"), New MariaDbServerVersion(New Version(10, 11)))
    End Sub

    Public Shared Function NuevoContextoCE(ParamArray opciones As Object()) As gestionseltefenEntities
        Return New gestionseltefenEntities
    End Function

    Public Sub AddToentidadespolizas(entidadPoliza As entidadespolizas)
        entidadespolizas.Add(entidadPoliza)
    End Sub

    Public Sub AddToentidades(entidad As entidades)
        entidades.Add(entidad)
    End Sub

    Public Sub AddTodirecciones(direccion As direcciones)
        direcciones.Add(direccion)
    End Sub

    Public Function GuardarCambios() As Integer
        Return SaveChanges()
    End Function

    ''' <summary>
    ''' Código del municipio con ese nombre en la provincia del código postal (sus dos primeras cifras), o
    ''' Nothing. Lee la fila entera para que el contexto la siga y rellene direcciones.municipios en las
    ''' direcciones que se añadan después con ese código.
    ''' </summary>
    Public Function ObTieneMunicipio(codigoPostal As String, poblacion As String) As String
        Dim provincia As String = Left(codigoPostal, 2)
        Return municipios.FirstOrDefault(Function(m) m.Codigo.StartsWith(provincia) AndAlso m.Nombre = poblacion)?.Codigo
    End Function

End Class

Public Module ExtensionesContexto

    <Extension>
    Public Sub AddObject(Of T As Class)(conjunto As DbSet(Of T), entidad As T)
        conjunto.Add(entidad)
    End Sub

End Module
