Partial Public Class ProcesosAvant2

    Public Shared Function ObtenerRamo(ByVal bd As bdGestionSeltefen.gestionseltefenEntities, ByVal producto As String) As bdGestionSeltefen.ramos
        Dim codRamo As String = Nothing
        ' Matching ignores case but not accents. A Nothing producto throws here. Unknown products
        ' fall to "9999".
        Select Case producto.ToUpper
            Case "AUTOS" : codRamo = "1"
            Case "MOTOS" : codRamo = "1-2"
            Case "CAMIONES" : codRamo = "1-4"
            Case "SALUD" : codRamo = "2-1"
            Case "COCHE DE SUSTITUCIÓN" : codRamo = "2-4"
            Case "ASISTENCIA EN CARRETERA" : codRamo = "2-4"
            Case "HOGAR" : codRamo = "3"
            Case "COMERCIOS" : codRamo = "3-2"
            Case "COMUNIDADES" : codRamo = "3-4"
            Case "VIDA-RIESGO" : codRamo = "7-1"
            Case "DECESOS" : codRamo = "7-3"
            Case "EMBARCACIONES" : codRamo = "8-3"
            Case "DEFENSA JURÍDICA" : codRamo = "10-1"
            Case Else : codRamo = "9999"
        End Select

        ' Returns Nothing when no ramo has this code.
        ObtenerRamo = (From x In bd.ramos Where x.Codigo = codRamo).FirstOrDefault
    End Function
    Public Shared Sub NotificarProblemaSeltefenSegunRamo(ByVal sAsunto As String, ByVal sCuerpo As String, ByVal poliza As bdGestionSeltefen.polizassg)
        Dim bd = bdGestionSeltefen.gestionseltefenEntities.NuevoContextoCE("POLIZASSG|ENTIDADES", False, Nothing, True, Nothing), EMAIL_EMISOR As String = "emisor@correduria.example"
        Try
            ' First throws if no "DEFECTO" account exists.
            Dim cuenta As bdGestionSeltefen.cuentascorreo = (From x In bd.cuentascorreo Where x.Codigo = "DEFECTO").First
            bdGestionSeltefen.correos.GeneraRegistroCorreo(bd, sAsunto, sCuerpo, cuenta, EMAIL_EMISOR, "soporte@proveedor.example", "", Nothing, False, "")
        Finally
            bd.Dispose()
        End Try
    End Sub

    Structure Documento
        Public nombre As String
        Public tipo As String
        Public contenido As Byte()
    End Structure

    ''' <summary>
    ''' compania, ramo and numPoliza must not be Nothing. And/Or do not short-circuit, so
    ''' ramo.Codigo is read for every company, not only Sanitas.
    ''' </summary>
    Public Shared Function ApañarNúmeroPóliza(ByVal compania As bdGestionSeltefen.companias, ByVal ramo As bdGestionSeltefen.ramos, ByVal numPoliza As String) As String
        'Para Ocaso, suele llegar un número de 9 cifras que puede llevar 0's delante, por lo que hay que rellenarlo con 0's hasta llevar 11 cifras
        If compania.Codigo = "0013" And numPoliza.Length <> 11 Then numPoliza = Microsoft.VisualBasic.Right(numPoliza, 11).PadLeft(11, "0")

        'Para Bilbao, hay que quitar los guiones si lo incluye
        If compania.Codigo = "0008" And numPoliza.Contains("-") Then numPoliza = numPoliza.Replace("-", "")

        'Para Sanitas hay que añadir un '0' delante si lo lleva el ramo correspondiente, en ambos el mismo
        'Si el nº de poliza recibido no comienza por 0, se lo añadimos
        If compania.Codigo = "0021" And Not numPoliza.StartsWith("0") And (ramo.Codigo = "1-2" Or ramo.Codigo = "1") Then numPoliza = "0" & numPoliza

        ' Trim and ToUpper run last, so the company rules see untrimmed input. For example, Ocaso
        ' "123456789" becomes "00123456789", and longer input keeps only its last 11 characters.
        Return numPoliza.Trim.ToUpper
    End Function
End Class
