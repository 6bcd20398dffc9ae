''' <summary>
''' The currency catalog (code to decimals) and the conversions between a payment's currency and
''' an invoice's or credit note's.
''' </summary>
Public Module Monedas
    Public DictCatMonedas As New Dictionary(Of String, Integer)

    Public Sub CargaCatMonedas()
        Dim dt As New DataTable
        If New DataAccess().loadMoneda(dt) Then
            For Each row As DataRow In dt.Rows
                DictCatMonedas(row("MONEDA").ToString().Trim()) = CInt(row("DECIM"))
            Next
        End If
    End Sub

    ''' <summary>
    ''' "Pagos": an amount in the payment's currency into the invoice's (times the rate).
    ''' "Facturas": an amount in the invoice's currency into the payment's (divided by the rate).
    ''' </summary>
    Public Function convertirMontoFinal(tipo As String, monto As Double, tipoCambio As Double) As Double
        If tipo = "Pagos" Then Return monto * tipoCambio
        Return monto / tipoCambio
    End Function

    ''' <summary>
    ''' An amount from one currency into another with the rate in pesos of the foreign one: from
    ''' MXN it is divided by the rate, into MXN or between others it is multiplied.
    ''' </summary>
    Public Function convertirMonto(monedaOrigen As String, monedaDestino As String, monto As Double, tipoCambio As Double) As Double
        If monedaOrigen = "MXN" Then Return monto / tipoCambio
        Return monto * tipoCambio
    End Function
End Module
