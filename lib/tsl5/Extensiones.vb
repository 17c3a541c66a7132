Imports System.Runtime.CompilerServices
Imports System.ServiceModel.Description

Namespace Extensiones

    Public Module StringExtensions

        ''' <summary>Devuelve "" en lugar de Nothing.</summary>
        <Extension>
        Public Function NothingAVacio(s As String) As String
            Return If(s, "")
        End Function

        ''' <summary>Los primeros n caracteres; Nothing se lee como "".</summary>
        <Extension>
        Public Function Acortar(s As String, n As Integer) As String
            s = NothingAVacio(s)
            Return If(s.Length > n, s.Substring(0, n), s)
        End Function

    End Module

    Public Module ServiceModelExtensions

        ''' <summary>Los comportamientos del punto de conexión (en .NET se llaman EndpointBehaviors).</summary>
        <Extension>
        Public Function Behaviors(endpoint As ServiceEndpoint) As KeyedByTypeCollection(Of IEndpointBehavior)
            Return endpoint.EndpointBehaviors
        End Function

    End Module

End Namespace
