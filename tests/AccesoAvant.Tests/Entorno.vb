Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.AspNetCore.Builder
Imports MySqlConnector
Imports bdGestionSeltefen
Imports bdGestionSeltefen.RSAvant2
Imports Xunit

<CollectionDefinition("Entorno")>
Public Class ColeccionEntorno
    Implements ICollectionFixture(Of Entorno)
End Class

''' <summary>
''' Una base de datos nueva creada con esquema.sql en el MariaDB de esta máquina, y el sustituto de Avant2
''' arrancado en 127.0.0.1 sobre una carpeta de datos temporal. Apunta a ellos las variables de entorno de
''' la biblioteca.
''' </summary>
Public Class Entorno
    Implements IDisposable

    Private Const BD As String = "gestionseltefen_pruebas"
    Public ReadOnly Datos As String
    Public ReadOnly Logs As String
    Public ReadOnly Servidor As WebApplication

    Public Sub New()
        Dim raiz As String = Directory.CreateTempSubdirectory("accesoavant-").FullName
        Datos = Path.Combine(raiz, "datos")
        Logs = Path.Combine(raiz, "logs")
        Using conexion As New MySqlConnection("Server=127.0.0.1;User=seltefen;Password=seltefen")
            conexion.Open()
            Dim esquema As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "esquema.sql"))
            Using orden As New MySqlCommand($"DROP DATABASE IF EXISTS {BD}; CREATE DATABASE {BD} CHARACTER SET utf8mb4; USE {BD}; {esquema}", conexion)
                orden.ExecuteNonQuery()
            End Using
        End Using
        Dim escucha As New TcpListener(IPAddress.Loopback, 0)
        escucha.Start()
        Dim url As String = $"http://127.0.0.1:{CType(escucha.LocalEndpoint, IPEndPoint).Port}"
        escucha.Stop()
        Environment.SetEnvironmentVariable("SELTEFEN_BD", $"Server=127.0.0.1;Database={BD};User=seltefen;Password=seltefen")
        Environment.SetEnvironmentVariable("AVANT2_URL", url & "/AvantIntegration2_72.svc")
        Environment.SetEnvironmentVariable("SLACK_WEBHOOK_URL", url & "/slack")
        Environment.SetEnvironmentVariable("SELTEFEN_LOGS", Logs)
        For Each carpeta In {"quotations", "eiac", "documents"}
            Directory.CreateDirectory(Path.Combine(Datos, carpeta))
        Next
        Servidor = Avant2.Program.Construir({"--urls", url, "--Avant2:Carpeta=" & Datos, "--Avant2:Usuario=<API_USER>", "--Avant2:Clave=<API_KEY>"})
        Servidor.StartAsync().Wait()
    End Sub

    ''' <summary>Deja en el sustituto el presupuesto, su EIAC y los documentos de su póliza.</summary>
    Public Sub Publicar(presupuesto As QuotationSummary, eiac As XDocument, ParamArray documentos As String())
        File.WriteAllText(Path.Combine(Datos, "quotations", $"{presupuesto.quotationId}.xml"), tsl5.Utilidades.Serializar(presupuesto), Encoding.Unicode)
        eiac?.Save(Path.Combine(Datos, "eiac", $"{presupuesto.quotationId}.xml"))
        For Each documento In If(documentos, {})
            Dim carpeta As String = Path.Combine(Datos, "documents", presupuesto.issuances(0).policyNumber)
            Directory.CreateDirectory(carpeta)
            File.WriteAllText(Path.Combine(carpeta, documento), $"Contenido de {documento}")
        Next
    End Sub

    Public Function Log() As String
        Return File.ReadAllText(Path.Combine(Logs, "Avant2.log"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Servidor.StopAsync().Wait()
    End Sub

End Class

''' <summary>Los datos de muestra del sustituto (stubs/Avant2/datos).</summary>
Public Module Muestras

    ''' <summary>Una muestra; con otro id pasa a estar emitida en 2025, fuera de las fechas de las demás pruebas.</summary>
    Public Function Presupuesto(id As Integer, Optional nuevoId As Integer = 0, Optional poliza As String = Nothing) As QuotationSummary
        Dim q As QuotationSummary = tsl5.Utilidades.Deserializa(File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "muestras", $"{id}.xml")), GetType(QuotationSummary))
        If nuevoId > 0 Then
            q.quotationId = nuevoId
            q.issueDate = #1/15/2025#
        End If
        If poliza IsNot Nothing Then q.issuances(0).policyNumber = poliza
        Return q
    End Function

    Public Function Eiac(id As Integer) As XDocument
        Return XDocument.Load(Path.Combine(AppContext.BaseDirectory, "muestras", "eiac", $"{id}.xml"))
    End Function

    ''' <summary>Cambia el texto del primer elemento de ese nombre.</summary>
    Public Sub Cambiar(documento As XDocument, nombre As String, valor As String)
        documento.Descendants().First(Function(e) e.Name.LocalName = nombre).Value = valor
    End Sub

End Module
