' SUSTITUTO (stand-in) del servicio Avant2: responde con lo que hay en su carpeta de datos.
'   quotations/*.xml       cada presupuesto, un QuotationSummary serializado (con holder y risk)
'   eiac/{quotationId}.xml el documento EIAC de cada presupuesto emitido
'   documents/{póliza}/*   los documentos de cada póliza
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports Microsoft.Extensions.Configuration
Imports bdGestionSeltefen.RSAvant2

''' <summary>
''' A folder-backed imitation of the AvantIntegration2_72 SOAP contract, in which every operation
''' first compares the request's user and key with Avant2:Usuario and Avant2:Clave and answers
''' FAILURE with a text in Item when they differ. searchQuotations deserializes every quotations
''' file on each call, filters them and drops holder and risk unless extended is set.
''' exportPoliciesData joins the Objetos children of later EIAC files into the first document.
''' getPolicyDocument returns one IssuedProduct holding every file of the policy's folder.
''' </summary>
Public Class ServicioAvant2
    Implements AvantIntegration2_72

    Private Const FALLO As String = "FAILURE"
    Private Const EXITO As String = "SUCCESS"
    Private Const CREDENCIALES_NO_VALIDAS As String = "Usuario o clave no válidos"
    Private ReadOnly configuracion As IConfiguration

    Public Sub New(configuracion As IConfiguration)
        Me.configuracion = configuracion
    End Sub

    Private Function Carpeta(subcarpeta As String) As String
        Return Path.Combine(configuracion("Avant2:Carpeta"), subcarpeta)
    End Function

    Private Function Autenticado(autenticacion As Authentication) As Boolean
        Return autenticacion IsNot Nothing AndAlso autenticacion.user = configuracion("Avant2:Usuario") AndAlso autenticacion.key = configuracion("Avant2:Clave")
    End Function

    Private Function Presupuestos() As IEnumerable(Of QuotationSummary)
        Return Directory.GetFiles(Carpeta("quotations"), "*.xml").OrderBy(Function(f) f).
            Select(Function(f) CType(tsl5.Utilidades.Deserializa(File.ReadAllBytes(f), GetType(QuotationSummary)), QuotationSummary))
    End Function

    Public Function searchQuotations(request As searchQuotationsRequest) As searchQuotationsResponse Implements AvantIntegration2_72.searchQuotations
        If Not Autenticado(request.authentication) Then Return New searchQuotationsResponse With {.code = FALLO, .Item = CREDENCIALES_NO_VALIDAS}
        Dim f As QuotationSearchFilter = If(request.filter, New QuotationSearchFilter)
        Dim lista = Presupuestos().Where(Function(q) (Not f.quotationIdSpecified OrElse q.quotationId = f.quotationId) AndAlso
            (String.IsNullOrEmpty(f.policyNumber) OrElse (q.issuances IsNot Nothing AndAlso q.issuances.Any(Function(i) i.policyNumber = f.policyNumber))) AndAlso
            (Not f.stateIdSpecified OrElse f.stateId = 0 OrElse q.stateId = f.stateId) AndAlso
            (Not f.fromIssueDateSpecified OrElse q.issueDate >= f.fromIssueDate) AndAlso
            (Not f.toIssueDateSpecified OrElse q.issueDate <= f.toIssueDate)).ToArray()
        If lista.Length = 0 Then Return New searchQuotationsResponse With {.code = FALLO, .Item = "No hay presupuestos que cumplan el filtro"}
        If Not (request.extendedSpecified AndAlso request.extended) Then
            For Each q In lista
                q.holder = Nothing
                q.risk = Nothing
            Next
        End If
        Return New searchQuotationsResponse With {.code = EXITO, .Item = New QuotationSearchResultsList With {.quotation = lista}}
    End Function

    ''' <summary>El EIAC de un presupuesto, o el de los emitidos entre dos fechas con sus pólizas juntas.</summary>
    Public Function exportPoliciesData(request As exportPoliciesDataRequest) As exportPoliciesDataResponse Implements AvantIntegration2_72.exportPoliciesData
        If Not Autenticado(request.authentication) Then Return New exportPoliciesDataResponse With {.code = FALLO, .Item = CREDENCIALES_NO_VALIDAS}
        Dim ids As IEnumerable(Of Integer)
        If request.quotationIdSpecified Then
            ids = {request.quotationId}
        Else
            ids = Presupuestos().Where(Function(q) (Not request.fromDateSpecified OrElse q.issueDate >= request.fromDate) AndAlso q.issueDate <= request.toDate).Select(Function(q) q.quotationId)
        End If
        Dim documentos = ids.Select(Function(id) Path.Combine(Carpeta("eiac"), $"{id}.xml")).Where(Function(f) File.Exists(f)).Select(Function(f) XDocument.Load(f)).ToList()
        If documentos.Count = 0 Then
            Return New exportPoliciesDataResponse With {.code = FALLO, .Item = If(request.quotationIdSpecified, $"No existe el presupuesto {request.quotationId}", "No hay pólizas en esas fechas")}
        End If
        Dim objetos As XElement = documentos(0).Descendants().First(Function(e) e.Name.LocalName = "Objetos")
        For Each otro In documentos.Skip(1)
            objetos.Add(otro.Descendants().First(Function(e) e.Name.LocalName = "Objetos").Elements())
        Next
        Return New exportPoliciesDataResponse With {.code = EXITO, .Item = Encoding.UTF8.GetBytes(documentos(0).ToString())}
    End Function

    Public Function getPolicyDocument(request As getPolicyDocumentRequest) As getPolicyDocumentResponse Implements AvantIntegration2_72.getPolicyDocument
        If Not Autenticado(request.authentication) Then Return New getPolicyDocumentResponse With {.code = FALLO, .Item = CREDENCIALES_NO_VALIDAS}
        Dim numero As String = CStr(request.Item)
        Dim carpetaPoliza As String = Path.Combine(Carpeta("documents"), If(numero, ""))
        If String.IsNullOrWhiteSpace(numero) OrElse Not Directory.Exists(carpetaPoliza) Then
            Return New getPolicyDocumentResponse With {.code = FALLO, .Item = $"No existe la póliza {numero}"}
        End If
        Dim documentos = Directory.GetFiles(carpetaPoliza).OrderBy(Function(f) f).Select(Function(f) New PolicyDocument With {
            .documentName = Path.GetFileName(f),
            .documentType = Path.GetExtension(f).TrimStart("."c).ToUpperInvariant(),
            .documentContent = File.ReadAllBytes(f)}).ToArray()
        Return New getPolicyDocumentResponse With {.code = EXITO, .Item = New IssuedProductsList With {.issuedProduct = {New IssuedProduct With {.documents = documentos}}}}
    End Function

End Class
