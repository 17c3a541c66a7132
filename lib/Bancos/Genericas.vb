''' <summary>
''' Checks IBANs by folding the rearranged characters into a running mod-97 remainder, so numbers of
''' any length never overflow an Integer.
''' </summary>
Public Module Genericas

    ''' <summary>Comprueba el dígito de control de un IBAN (ISO 13616, módulo 97).</summary>
    Public Function IBANCorrecto(iban As String) As Boolean
        If String.IsNullOrWhiteSpace(iban) Then Return False
        iban = iban.Replace(" ", "").ToUpperInvariant
        If iban.Length < 5 OrElse Not iban.All(Function(c) Char.IsAsciiLetterOrDigit(c)) Then Return False
        Dim resto As Integer = 0
        For Each c As Char In iban.Substring(4) & iban.Substring(0, 4)
            Dim valor As Integer = If(Char.IsAsciiDigit(c), AscW(c) - AscW("0"c), AscW(c) - AscW("A"c) + 10)
            ' A letter counts as two digits, hence the ×100: resto 5 followed by 'B' (11) gives
            ' 511 Mod 97 = 26.
            resto = (resto * If(valor > 9, 100, 10) + valor) Mod 97
        Next
        Return resto = 1
    End Function

End Module
