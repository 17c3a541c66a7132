Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Xml.Serialization

Namespace Utilidades

    Public Module Funciones

        ''' <summary>Lee con XmlSerializer un objeto del tipo dado desde sus bytes.</summary>
        Public Function Deserializa(b As Byte(), tipo As Type) As Object
            Using ms As New MemoryStream(b)
                Return New XmlSerializer(tipo).Deserialize(ms)
            End Using
        End Function

        ''' <summary>Escribe con XmlSerializer el objeto como texto XML.</summary>
        Public Function Serializar(obj As Object) As String
            Using sw As New StringWriter
                Dim ser As New XmlSerializer(obj.GetType)
                ser.Serialize(sw, obj)
                Return sw.ToString
            End Using
        End Function

        ''' <summary>
        ''' Publica el texto en el webhook de Slack de la variable de entorno SLACK_WEBHOOK_URL; sin ella no
        ''' se envía nada.
        ''' </summary>
        Public Sub EnviarNotificacionSlack(texto As String, icono As String, canal As String, origen As String)
            Dim url As String = Environment.GetEnvironmentVariable("SLACK_WEBHOOK_URL")
            If String.IsNullOrWhiteSpace(url) Then Return
            Dim cuerpo As String = Json.JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                {"channel", canal}, {"username", origen}, {"icon_emoji", icono}, {"text", texto}})
            Using cliente As New HttpClient
                cliente.PostAsync(url, New StringContent(cuerpo, Encoding.UTF8, "application/json")).Result.EnsureSuccessStatusCode()
            End Using
        End Sub

    End Module

End Namespace
