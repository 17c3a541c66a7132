' SUSTITUTO (stand-in) del servicio SOAP de integración de Avant2 y del webhook de Slack, que aquí no
' se pueden tener. Sirve en 127.0.0.1 el mismo contrato RSAvant2 sobre una carpeta de datos
' (ServicioAvant2.vb) y guarda en slack.log, dentro de esa carpeta, cada aviso que recibe en /slack.
' Ajustes: Avant2:Usuario, Avant2:Clave y Avant2:Carpeta (appsettings.json o la línea de órdenes).
Imports System.IO
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports SoapCore
Imports bdGestionSeltefen.RSAvant2

Public Module Program

    Public Sub Main(args As String())
        Construir(args).Run()
    End Sub

    ''' <summary>El servicio SOAP en /AvantIntegration2_72.svc y el webhook de Slack en /slack.</summary>
    Public Function Construir(args As String()) As WebApplication
        Dim builder = WebApplication.CreateBuilder(New WebApplicationOptions With {.Args = args, .ContentRootPath = AppContext.BaseDirectory})
        Dim carpeta As String = Path.Combine(builder.Environment.ContentRootPath, builder.Configuration("Avant2:Carpeta"))
        builder.Configuration("Avant2:Carpeta") = carpeta
        builder.Services.AddSoapCore()
        builder.Services.AddSingleton(Of AvantIntegration2_72, ServicioAvant2)()
        Dim app = builder.Build()
        CType(app, IApplicationBuilder).UseSoapEndpoint(Of AvantIntegration2_72)("/AvantIntegration2_72.svc", New SoapEncoderOptions(), SoapSerializer.XmlSerializer)
        app.MapPost("/slack", New RequestDelegate(
            Async Function(contexto As HttpContext)
                Using lector As New StreamReader(contexto.Request.Body)
                    Dim aviso As String = Await lector.ReadToEndAsync()
                    SyncLock carpeta
                        File.AppendAllText(Path.Combine(carpeta, "slack.log"), aviso & Environment.NewLine)
                    End SyncLock
                End Using
            End Function))
        Return app
    End Function

End Module
