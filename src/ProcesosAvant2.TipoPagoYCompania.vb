Imports bdGestionSeltefen
Imports ProcesosEIAC_V5

Partial Public Class ProcesosAvant2

    ''' <summary>
    ''' Returns the payment-type enumeration id for the policy, and may also set poliza.idTipoPago
    ''' and clear poliza.IBAN.
    ''' </summary>
    Private Shared Function ObtenerTipoPago(bd As bdGestionSeltefen.gestionseltefenEntities, poliza As bdGestionSeltefen.polizassg, Optional ByRef tipPol As tipo_poliza = Nothing) As Integer
        Dim ttp As Nullable(Of Integer)

        '06/08/2021
        If tipPol IsNot Nothing Then
            Dim TipoPago As String = ""

            Dim od As n_tipo_otrodatoDato = Nothing
            Try
                ' Any failure here, such as a missing data item or an unmatched enumeration code,
                ' is ignored and leaves idTipoPago unchanged; the return value never depends on
                ' this block.
                od = tipPol.OtrosDatos.Where(Function(x) x.IdDato.ToLower = "avantPaymentType".ToLower).FirstOrDefault()
                TipoPago = od.ValorSubdato
                poliza.idTipoPago = bd.enumeraciones.FirstOrDefault(Function(x) x.Codigo = TipoPago).idEnumeracion
            Catch ex As Exception

            End Try
        End If

        If poliza.companias.Codigo = "0021" Then
            If poliza.ramos.Codigo <> "1-2" AndAlso poliza.ramos.Codigo <> "1" Then
                ttp = bd.enumeraciones.First(Function(x) x.Codigo = "TIPP.CIA").idEnumeracion
            ElseIf poliza.ramos.Codigo = "1-2" Or poliza.ramos.Codigo = "1" Then
                '20/10/2021. Se añade también el ramo "1"
                '20.nov.2020. Algunas pólizas de Allianz que no llegan a través de AVANT se ponen con forma de pago CO
                If poliza.IBAN = "ES2931870812811095010623" Or poliza.IBAN = "ES9631870822561094664628" Then
                    ttp = bd.enumeraciones.First(Function(x) x.Codigo = "TIPP.CO").idEnumeracion
                    ' The IBAN is cleared so a policy moved to CO payment keeps no bank account.
                    poliza.IBAN = ""
                End If
            End If
        ElseIf poliza.companias.Codigo = "0045" Then
            If poliza.ramos.Codigo = "2-1" Then
                ttp = bd.enumeraciones.First(Function(x) x.Codigo = "TIPP.CIA").idEnumeracion
                poliza.IBAN = ""
            End If
        ElseIf poliza.companias.Codigo = "0044" Then
            If poliza.ramos.Codigo = "1" And poliza.enumeraciones1.Codigo = "TCO.S" Then
                ttp = bd.enumeraciones.First(Function(x) x.Codigo = "TIPP.CIA").idEnumeracion
                poliza.IBAN = ""
            End If
        End If

        If poliza.companias.Codigo = "0044" And poliza.ramos.Codigo = "7-1" Then
            ttp = bd.enumeraciones.First(Function(x) x.Codigo = "TIPP.CIA").idEnumeracion
            poliza.IBAN = ""
        End If

        ' No rule matched, so the default is TIPP.BA. Every TIPP code used must exist in
        ' enumeraciones, or First throws.
        If ttp Is Nothing Then
            ttp = bd.enumeraciones.First(Function(x) x.Codigo = "TIPP.BA").idEnumeracion
        End If
        Return ttp
    End Function

    ''' <summary>
    ''' Obtiene el código de compañia a partir de la descripción en AVANT
    ''' </summary>
    ''' <remarks>30/12/2021. Modifica las siguientes condiciones para identificar una póliza como Generali:
    '''      - Si el número de póliza es UVG.XX debe ir a la compañía con código 0008 Generali.
    '''      - Si el número de póliza empieza por 04 debe ir a la compañía con código 0025 Generali ON y el producto de la póliza debe ser AUTOS </remarks>
    Public Shared Function ObtenerCompania(bd As bdGestionSeltefen.gestionseltefenEntities, compania As String, NumeroPoliza As String, Producto As String) As Object
        ' Non-ASCII characters are removed rather than converted, so "Compañía" becomes "COMPAA"
        ' and only plain-ASCII names match the cases below.
        Dim comp = System.Text.RegularExpressions.Regex.Replace(compania, "[^\u0000-\u007F]+", String.Empty).ToUpper
        Dim codComp = ""

        Select Case comp
            Case "ARAG"
                codComp = "0011"
            Case "AXA"
                codComp = "0027"
            Case "CASER"
                codComp = "0017"
            Case "FIATC"
                codComp = "0045"
            Case "GENERALI ON"
                If NumeroPoliza.ToUpper.StartsWith("04") Then
                    codComp = "0025"
                Else
                    codComp = "0008"
                End If
            Case "GENERALI"
                '11/06/2021. Como se indica en el proyecto "Seltefen: Arreglar errores en la interface Avant 2022.06.11.eml",
                '            si la compañía es Generali, el número de la póliza empieza por 04 y el producto es Comercios va a Generali ON
                If NumeroPoliza.ToUpper.StartsWith("04") AndAlso Producto.ToUpper = "COMERCIOS" Then
                    codComp = "0025"
                Else
                    codComp = "0008"
                End If
            Case "LIBERTY"
                '30/12/2021. Si es Generali va a nosotros, sino va a Generali ON
                If NumeroPoliza.ToUpper.StartsWith("UVG") AndAlso Producto.ToUpper = "AUTOS" Then
                    codComp = "0008"
                Else
                    codComp = "0025"
                End If
            Case "MAPFRE"
                codComp = "0030"
            Case "PLUS ULTRA"
                codComp = "0002"
            Case "REALE"
                codComp = "0051"
            Case "HELVETIA"
                codComp = "0026"
            Case "METROPOLIS"
                codComp = "0046"
            Case "RACE"
                codComp = "0048"
            Case "PELAYO"
                codComp = "0043"
            Case "ALLIANZ"
                codComp = "0021"
            Case Else
                ' The first company whose name contains the cleaned text is used; if several
                ' match, only one is taken.
                Dim codCompPP = bd.companias.FirstOrDefault(Function(x) x.Nombre.ToUpper.Contains(comp.ToUpper))
                If codCompPP Is Nothing Then
                    Throw New Exception("Compañía no encontrada '" & compania & "'")
                End If
                codComp = codCompPP.Codigo
        End Select

        ' Returns Nothing if no company has the chosen code.
        Return bd.companias.FirstOrDefault(Function(x) x.Codigo = codComp)
    End Function
End Class
