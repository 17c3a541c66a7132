Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace RSAvant2

    ''' <summary>Contrato SOAP del servicio de integración de Avant2 (formato XmlSerializer).</summary>
    <ServiceContract(Namespace:="http://www.codeoscopic.com/avant/2016/ws/XMLSchema")>
    <XmlSerializerFormat>
    Public Interface AvantIntegration2_72
        ''' <summary>
        ''' Every operation takes one request object and returns one response whose Item is either a
        ''' result or an error string.
        ''' </summary>
        <OperationContract> Function searchQuotations(request As searchQuotationsRequest) As searchQuotationsResponse
        <OperationContract> Function exportPoliciesData(request As exportPoliciesDataRequest) As exportPoliciesDataResponse
        <OperationContract> Function getPolicyDocument(request As getPolicyDocumentRequest) As getPolicyDocumentResponse
    End Interface

    ''' <summary>Cliente del servicio en la dirección de la variable de entorno AVANT2_URL.</summary>
    Public Class AvantIntegration2_72Client
        Inherits ClientBase(Of AvantIntegration2_72)
        Implements AvantIntegration2_72

        ''' <summary>
        ''' The 64 MiB limit (67,108,864 bytes) replaces the binding's 65,536-byte default, which
        ''' base64 policy data and documents could exceed; AVANT2_URL must be set before the client
        ''' is built.
        ''' </summary>
        Public Sub New()
            MyBase.New(New BasicHttpBinding With {.MaxReceivedMessageSize = 64 * 1024 * 1024}, New EndpointAddress(Environment.GetEnvironmentVariable("AVANT2_URL")))
        End Sub

        Public Function searchQuotations(request As searchQuotationsRequest) As searchQuotationsResponse Implements AvantIntegration2_72.searchQuotations
            ' Each method just forwards to the channel that ClientBase opens for the contract.
            Return Channel.searchQuotations(request)
        End Function

        Public Function exportPoliciesData(request As exportPoliciesDataRequest) As exportPoliciesDataResponse Implements AvantIntegration2_72.exportPoliciesData
            Return Channel.exportPoliciesData(request)
        End Function

        Public Function getPolicyDocument(request As getPolicyDocumentRequest) As getPolicyDocumentResponse Implements AvantIntegration2_72.getPolicyDocument
            Return Channel.getPolicyDocument(request)
        End Function
    End Class

    Public Class Authentication
        ''' <summary>
        ''' Credentials travel inside every request body, not in a transport header.
        ''' </summary>
        Public Property user As String
        Public Property key As String
    End Class

    Public Class searchQuotationsRequest
        Public Property authentication As Authentication
        Public Property extended As Boolean
        ''' <summary>
        ''' By the XmlSerializer Specified convention, extended is written only when
        ''' extendedSpecified is True; left False, the element is omitted.
        ''' </summary>
        <XmlIgnore> Public Property extendedSpecified As Boolean
        Public Property filter As QuotationSearchFilter
    End Class

    Public Class QuotationSearchFilter
        ''' <summary>
        ''' Each filter value with a Specified partner is sent only if that flag is set, e.g. a date
        ''' range needs fromIssueDate and fromIssueDateSpecified both set; policyNumber is omitted
        ''' while Nothing.
        ''' </summary>
        Public Property quotationId As Integer
        <XmlIgnore> Public Property quotationIdSpecified As Boolean
        Public Property policyNumber As String
        Public Property stateId As Integer
        <XmlIgnore> Public Property stateIdSpecified As Boolean
        Public Property fromIssueDate As Date
        <XmlIgnore> Public Property fromIssueDateSpecified As Boolean
        Public Property toIssueDate As Date
        <XmlIgnore> Public Property toIssueDateSpecified As Boolean
    End Class

    Public Class searchQuotationsResponse
        Public Property code As String
        ''' <summary>
        ''' The element name decides the type: quotations gives a QuotationSearchResultsList and
        ''' error a String, so callers test Item with TypeOf.
        ''' </summary>
        <XmlElement("quotations", GetType(QuotationSearchResultsList)), XmlElement("error", GetType(String))>
        Public Property Item As Object
    End Class

    Public Class QuotationSearchResultsList
        ''' <summary>
        ''' XmlElement on an array reads the repeated quotation elements directly inside quotations,
        ''' with no extra wrapper.
        ''' </summary>
        <XmlElement("quotation")> Public Property quotation As QuotationSummary()
    End Class

    ''' <summary>Un presupuesto; holder y risk son la parte extendida.</summary>
    Public Class QuotationSummary
        ''' <summary>
        ''' quotationId is the key the other requests use to refer back to this quotation.
        ''' </summary>
        Public Property quotationId As Integer
        Public Property polizaId As String
        Public Property stateId As Integer
        Public Property issueDate As Date
        Public Property effectDate As Date
        Public Property product As String
        Public Property riskSummary As String
        Public Property issuedCompanyName As String
        Public Property user As String
        ''' <summary>
        ''' A quotation can carry several issuances; the importer takes the policy number of the
        ''' active one.
        ''' </summary>
        Public Property issuances As IssuanceSummary()
        Public Property holder As PersonSummary
        ''' <summary>
        ''' Declared as the abstract RiskSummary, the actual type comes from xsi:type in the XML.
        ''' </summary>
        Public Property risk As RiskSummary
    End Class

    Public Class IssuanceSummary
        Public Property policyNumber As String
        Public Property company As String
        Public Property modality As String
        Public Property installment As String
        Public Property isActive As Boolean
    End Class

    Public Class PersonSummary
        Public Property identification As String
        Public Property name As String
        Public Property firstSurname As String
        Public Property secondSurname As String
        Public Property gender As String
        Public Property maritalStatus As String
        Public Property birthDate As Date?
        Public Property permissionDate As Date?
        Public Property mainPhone As String
        Public Property otherPhone As String
        Public Property email As String
        Public Property postalAddress As PostalAddressSummary
    End Class

    Public Class PostalAddressSummary
        Public Property streetType As String
        Public Property streetName As String
        Public Property number As String
        Public Property block As String
        Public Property stairs As String
        Public Property floor As String
        Public Property door As String
        Public Property rest As String
        Public Property postalCode As String
        Public Property town As String
    End Class

    ''' <summary>
    ''' Without these XmlInclude entries the serializer would not know the derived types and could
    ''' not read a risk typed as car, motorbike or home.
    ''' </summary>
    <XmlInclude(GetType(CarSummary)), XmlInclude(GetType(MotorbikeSummary)), XmlInclude(GetType(HomeSummary))>
    Public MustInherit Class RiskSummary
    End Class

    ''' <summary>
    ''' Shared vehicle fields; only CarSummary and MotorbikeSummary are concrete.
    ''' </summary>
    Public MustInherit Class VehicleSummary
        Inherits RiskSummary
        Public Property plate As String
        Public Property model As String
        ''' <summary>
        ''' Each role is a separate person and may be absent.
        ''' </summary>
        Public Property owner As PersonSummary
        Public Property habitualDriver As PersonSummary
        Public Property occasionalDriver As PersonSummary
    End Class

    Public Class CarSummary
        Inherits VehicleSummary
    End Class

    Public Class MotorbikeSummary
        Inherits VehicleSummary
    End Class

    Public Class HomeSummary
        Inherits RiskSummary
        Public Property address As PostalAddressSummary
    End Class

    Public Class exportPoliciesDataRequest
        Public Property authentication As Authentication
        Public Property quotationId As Integer
        ''' <summary>
        ''' quotationId and fromDate go out only with their Specified flags; toDate has no such
        ''' flag, so it is always written, as Date.MinValue if never set.
        ''' </summary>
        <XmlIgnore> Public Property quotationIdSpecified As Boolean
        Public Property fromDate As Date
        <XmlIgnore> Public Property fromDateSpecified As Boolean
        Public Property toDate As Date
    End Class

    Public Class exportPoliciesDataResponse
        Public Property code As String
        ''' <summary>
        ''' data arrives as base64 text and is decoded into a Byte array; an error element yields a
        ''' String instead.
        ''' </summary>
        <XmlElement("data", GetType(Byte()), DataType:="base64Binary"), XmlElement("error", GetType(String))>
        Public Property Item As Object
    End Class

    Public Class getPolicyDocumentRequest
        Public Property authentication As Authentication
        ''' <summary>
        ''' Only one choice is declared, so Item must hold the policy number as a String.
        ''' </summary>
        <XmlElement("policyNumber", GetType(String))>
        Public Property Item As Object
    End Class

    Public Class getPolicyDocumentResponse
        Public Property code As String
        ''' <summary>
        ''' As with the other responses, TypeOf on Item tells the documents from an error string.
        ''' </summary>
        <XmlElement("issuedProducts", GetType(IssuedProductsList)), XmlElement("error", GetType(String))>
        Public Property Item As Object
    End Class

    Public Class IssuedProductsList
        <XmlElement("issuedProduct")> Public Property issuedProduct As IssuedProduct()
    End Class

    Public Class IssuedProduct
        ''' <summary>
        ''' Each document element of an issued product is read straight into this array.
        ''' </summary>
        <XmlElement("document")> Public Property documents As PolicyDocument()
    End Class

    Public Class PolicyDocument
        Public Property documentName As String
        Public Property documentType As String
        ''' <summary>
        ''' XmlSerializer reads a Byte array from base64 text by default.
        ''' </summary>
        Public Property documentContent As Byte()
    End Class

End Namespace
