' Validates payment-receipt data before it is accepted, by two independent routes. The Shared
' validacionCRP walks a Pagos table and its DocRelacionado rows, linked by id and idPago. For each
' payment it checks required fields, the exchange rate, the related-document amounts converted
' into the payment currency, and the signing data. It returns on the first failure with an
' HTML-formatted message in _msg. validacionesRP instead works on one payment and document pair
' loaded into the public fields beforehand; it writes msg_Error on failure and, on success,
' recomputes a balance field.
Imports System.Data
Public Class Validaciones
    ''' <summary>
    ''' Set only by validacionesRP when it fails; a later successful call leaves the earlier text in
    ''' place.
    ''' </summary>
    Public msg_Error As String = String.Empty
    ''' <summary>
    ''' Related-document count; a value above 1 makes ImpPagado mandatory in validacionesRP.
    ''' </summary>
    Public countDR As Integer = 0
    Public MonedaP As String = String.Empty
    ''' <summary>
    ''' Input rate of the related document; validacionesRP overwrites it with 1 or with ImporteDR /
    ''' ImpPagado when the document and payment currencies differ.
    ''' </summary>
    Public TipoCambioDR As Double = 0.0
    Public MonedaDR As String = String.Empty
    Public ImporteDR As Double = 0.0
    Public ImpSaldoAnt As Double = 0.0
    Public ImpPagado As Double = 0.0
    Public ImpSaldoInsoluto As Double = 0.0
    Public MetodoPago As String = String.Empty
    Public TipoCambioP As String = String.Empty            'string para saber si es nulo... tipo de cambio de la seccion de pagos del xml
    Public Monto As String = String.Empty                      'string por si no existe lanzar la excepcion
    ''' <summary>
    ''' Zero is treated as absent by the PPD check in validacionesRP.
    ''' </summary>
    Public NumParcialidad As Integer = 0

    ''' <summary>
    ''' Each Pagos row must have at least one DocRelacionado row whose idPago equals its id. An
    ''' empty Pagos table returns True without touching _msg.
    ''' </summary>
    Public Shared Function validacionCRP(ByVal dsPago As DataSet, ByVal dsDocRelacionado As DataSet, ByRef _msg As String) As Boolean
        Try
            Dim moneda As String
            Dim pagoConvertido As Double
            Dim tipoCambioSeccionPago As Double
            Dim pagoMonto As Double
            Dim count As Integer
            

            ' Checks run per payment in a fixed order, and the first failing one sets _msg and
            ' returns False, so later payments are not examined.
            For k As Integer = 0 To dsPago.Tables("Pagos").Rows.Count - 1
                count = 0

                'Buscar si el documento relacionado se encuentra en pago
                For f As Integer = 0 To dsDocRelacionado.Tables("DocRelacionado").Rows.Count - 1
                    ' Object.Equals compares the boxed values, so id and idPago must match in type
                    ' as well as value to count as linked.
                    If Equals(dsPago.Tables("Pagos").Rows(k).Item("id"), dsDocRelacionado.Tables("DocRelacionado").Rows(f).Item("idPago")) Then
                        count = count + 1
                    End If
                Next

                If count = 0 Then

                    ' Tables("pagos") finds the "Pagos" table because DataSet table lookup falls
                    ' back to ignoring case when only one name matches that way.
                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No cuenta con Documento Relacionado " & "<br />"
                    Return False
                End If

                'Buscar si tiene alguna fecha de pago
                If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("FechaPago").ToString.Trim, String.Empty) Then

                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No cuenta con alguna Fecha de Pago " & "<br />"
                    Return False
                End If

                ' Parsed with Convert.ToDateTime under the current culture and compared with the
                ' current time, so today's date without a time part (midnight) passes while
                ' tomorrow's fails.
                If Convert.ToDateTime(dsPago.Tables("Pagos").Rows(k).Item("FechaPago").ToString.Trim) > System.DateTime.Now() Then

                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,La fecha seleccionada es mayor al d&iacute;a actual " & "<br />"
                    Return False
                End If

                If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("FormaPago").ToString.Trim, "99") Then

                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,Cuenta con un tipo de pago 99 " & "<br />"
                    Return False
                End If

                If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("Moneda").ToString.Trim, String.Empty) Then

                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No se cuenta con moneda " & "<br />"
                    Return False
                End If

                ' Together with the two checks below, this requires TipoCambio to be empty for MXN
                ' and present and positive for every other currency; a non-numeric rate makes CDbl
                ' throw, which the Catch reports.
                If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("Moneda").ToString.Trim, "MXN") Then
                    If Not String.Equals(dsPago.Tables("Pagos").Rows(k).Item("TipoCambio").ToString.Trim, String.Empty) Then
                        _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,El tipo de cambio cuenta con un valor cuando se tiene seleccionado moneda MXN " & "<br />"
                        Return False
                    End If
                End If

                If Not String.Equals(dsPago.Tables("Pagos").Rows(k).Item("Moneda").ToString.Trim, "MXN") Then
                    If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("TipoCambio").ToString.Trim, String.Empty) Then

                        _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,El tipo de cambio se encuentra vac&iacute;o " & "<br />"
                        Return False
                    End If
                End If

                If Not String.Equals(dsPago.Tables("Pagos").Rows(k).Item("Moneda").ToString.Trim, "MXN") Then
                    If CDbl(dsPago.Tables("Pagos").Rows(k).Item("TipoCambio").ToString.Trim) <= 0 Then
                        _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,El tipo de cambio es menor o igual cero " & "<br />"
                        Return False
                    End If
                End If

                If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("Monto").ToString.Trim, String.Empty) Then

                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No se cuenta con moneda " & "<br />"
                    Return False
                End If

                If Not CDbl(dsPago.Tables("Pagos").Rows(k).Item("Monto").ToString.Trim) > 0 Then
                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,El monto no es mayor a 0 " & "<br />"
                    Return False
                End If

                '============================================
                '== Convertir en documento relacionado

                moneda = dsPago.Tables("Pagos").Rows(k).Item("Moneda").ToString.Trim
                ' The rate stays 1 for MXN, so dividing by it leaves MXN amounts unchanged;
                ' pagoConvertido collects the related documents' amounts expressed in the payment
                ' currency.
                tipoCambioSeccionPago = 1.0
                If Not String.Equals(moneda, "MXN") Then
                    tipoCambioSeccionPago = Convert.ToDouble(dsPago.Tables("Pagos").Rows(k).Item("TipoCambio").ToString.Trim)
                End If
                pagoMonto = Convert.ToDouble(dsPago.Tables("Pagos").Rows(k).Item("Monto").ToString.Trim)
                pagoConvertido = 0.0

                For l As Integer = 0 To dsDocRelacionado.Tables("DocRelacionado").Rows.Count - 1
                    ' Only this payment's own documents are checked and summed.
                    If Not Equals(dsPago.Tables("Pagos").Rows(k).Item("id"), dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idPago")) Then Continue For

                    ' impPagado must be positive for every linked document, whatever its payment
                    ' method.
                    If Not CDbl(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impPagado").ToString.Trim) > 0 Then

                        _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                                    " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                                    " , El importe pagado no es mayor 0 " & "<br />"
                        Return False
                    End If
                    ''Validacion, si el documento relacionado es PPD, blabla
                    If String.Equals(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("metodoPagoDr").ToString.Trim, "PPD") Then

                        If String.Equals(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("numParcial").ToString.Trim, String.Empty) Then
                            _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                                            " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                                            " , No se encontro n&uacute;mero de parcialidad " & "<br />"
                            Return False
                        End If

                        If String.Equals(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impSaldoAnt").ToString.Trim, String.Empty) Then
                            _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                                            " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                                            " , No se encontro el monto del saldo insoluto de la parcialidad anterior " & "<br />"
                            Return False
                        End If

                        If Not CDbl(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impSaldoAnt").ToString.Trim) >= 0 Then
                            _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                                            " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                                            " , El monto del saldo insoluto de la parcialidad anterior es menor a 0 " & "<br />"
                            Return False
                        End If

                        ' Done in Decimal, so equal amounts such as 100.10 and 100.10 subtract to
                        ' exactly 0 and pass.
                        If (Convert.ToDecimal(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impSaldoAnt").ToString.Trim) - Convert.ToDecimal(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impPagado").ToString.Trim)) < 0 Then
                            _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                                            " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                                            " , La diferencia entre el importe del saldo anterior y el monto del pago es menor a 0 " & "<br />"
                            Return False
                        End If

                    End If

                    ' Three cases decide how impPagado is turned into the payment currency: same
                    ' currency adds it as is, a document in MXN divides by the payment's rate, and
                    ' any other document currency divides by the document's own tipoCambioDr.
                    If (String.Equals(moneda, dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("monedaDr").ToString.Trim)) Then 'Sin importar el valor, comparemos monedas.
                        'Si sigo en el mismo tipo de moneda
                        If CDbl(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impPagado").ToString.Trim) > pagoMonto Then

                            _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                            " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                            " , El monto del documento relacionado es mayor que el monto de pago " & "<br />"
                            Return False
                        End If
                        pagoConvertido += Convert.ToDouble(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impPagado").ToString.Trim)
                    ElseIf (String.Equals(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("monedaDr").ToString.Trim, "MXN")) Then

                        'Si cambio de tipo de moneda y cambio es MXN
                        Dim importePagado As Double
                        importePagado = Convert.ToDouble(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impPagado").ToString.Trim)
                        ' For example, with a payment of 100 USD at rate 20, a document paying
                        ' 1500 MXN counts as 1500 / 20 = 75.
                        If importePagado / tipoCambioSeccionPago > pagoMonto Then
                            _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                            " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                            " , El importe pagado del documento relacionado es mayor que el monto de pago " & "<br />"
                            Return False
                        Else
                            pagoConvertido += importePagado / tipoCambioSeccionPago
                        End If
                    Else
                        'Si cambio de tipo de moneda y cambiamos a moneda extranjera, tipo de cambio es tipo de moneda extranjera
                        Dim montoPagado As Double
                        montoPagado = Convert.ToDouble(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("impPagado").ToString.Trim)
                        Dim tipoCambioPagado As Double
                        tipoCambioPagado = Convert.ToDouble(dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("tipoCambioDr").ToString.Trim)
                        ' For example, with a payment of 1000 MXN, a USD document paying 40 with
                        ' tipoCambioDr 0.05 counts as 40 / 0.05 = 800; a missing or non-numeric
                        ' rate throws into the Catch.
                        If montoPagado / tipoCambioPagado > pagoMonto Then
                            _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                            " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                            " , El importe pagado del documento relacionado es mayor que el monto de pago " & "<br />"
                            Return False
                        Else
                            pagoConvertido += montoPagado / tipoCambioPagado
                        End If
                    End If
                    ' Checked after each document, so the running sum fails as soon as it passes
                    ' Monto: with Monto 100 USD, documents worth 75 and 30 reach 105, and the
                    ' second document is named in the message.
                    If pagoConvertido > pagoMonto Then
                        _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & _
                       " Documento Relacionado id " & dsDocRelacionado.Tables("DocRelacionado").Rows(l).Item("idDoc").ToString.Trim & _
                       " , El acumulado del importe pagado del documento relacionado es mayor que el monto de pago " & "<br />"
                        Return False
                    End If
                Next

                '=========================================


                If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("rfcOperador").ToString.Trim, String.Empty) Then
                    ' Each payment must name the RFC of the issuing entity and a beneficiary
                    ' account, regardless of currency or payment form.
                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No cuenta con algun RFC de la entidad emisora de la cuenta origen " & "<br />"
                    Return False
                End If

                If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("CtaBeneficiario").ToString.Trim, String.Empty) Then

                    _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No se cuenta con alguna cuenta en donde se recibir&aacute; el pago " & "<br />"
                    Return False
                End If

                'Validaciones para cuando existe el complemento
                If Not String.Equals(dsPago.Tables("Pagos").Rows(k).Item("TipoCadPago").ToString.Trim, String.Empty) Then
                    ' CerPago, CadPago and SelloPago are required only when TipoCadPago is filled,
                    ' and then all three are.
                    If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("CerPago").ToString.Trim, String.Empty) Then

                        _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No se encuentra algun certificado que corresponda al pago " & "<br />"
                        Return False
                    End If
                    If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("CadPago").ToString.Trim, String.Empty) Then

                        _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No se encuentra cadena original del comprobante de pago " & "<br />"
                        Return False
                    End If
                    If String.Equals(dsPago.Tables("Pagos").Rows(k).Item("SelloPago").ToString.Trim, String.Empty) Then

                        _msg = "Pago id: " & dsPago.Tables("pagos").Rows(k).Item("Id").ToString.Trim & " ,No se encuentra sello original que se asocie al pago " & "<br />"
                        Return False
                    End If
                End If
            Next
            ' Reached only when every payment has passed all checks.
            Return True

        Catch ex As Exception
            ' Any exception, such as a missing table or column or an unparsable number or date, is
            ' reported with quotes and line breaks removed, so _msg stays a single line without
            ' quote characters.
            _msg = ex.Message.Replace("'", "").Replace(Chr(34), "").Replace(Chr(13), "").Replace(Chr(10), "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs its checks in order on the public fields and may modify TipoCambioDR, ImpSaldoInsoluto
    ''' or ImpSaldoAnt. It has no Try, so any exception propagates to the caller.
    ''' </summary>
    Public Function validacionesRP() As Boolean
        ' Val reads the leading number of the string and returns 0 for an empty or non-numeric
        ' one, so a TipoCambioP of "" or "abc" counts as missing; an empty MonedaP also counts as
        ' non-MXN.
        If Not MonedaP = "MXN" Then
            'valida tipo de cambio
            If Val(TipoCambioP) = 0 Then
                msg_Error = "El atributo TipoCambioP debe de exisitir"
                Return False
            End If
        End If

        If Not MonedaDR = MonedaP Then
            'si la moneda del DR y del Pago es Diferente vamos a validar  si puede existir el TpCambio
            'Moneda DR == MXN , EntonCes TipoCambioDR = 1
            If MonedaDR = "MXN" Then
                TipoCambioDR = 1
            Else 'Moneda DR es <> del Resto de las Monedas , EntonCes TipoCambioDRes Obligatorio y Mayor que 0
                If TipoCambioDR = 0 Then
                    msg_Error = "El atributo TipoCambioDR debe exisitir"
                    Return False
                Else 'deberia de trabajar con el siguiente tipo de cambio que es =implicitoDR = ImporteDR/ImpPagado
                    TipoCambioDR = ImporteDR / ImpPagado
                End If

            End If

        End If
        ' Or evaluates both sides. After the block above, any positive TipoCambioDR, including the
        ' forced 1, makes ImpPagado mandatory.
        If countDR > 1 Or TipoCambioDR > 0 Then

            If ImpPagado <= 0 Then
                msg_Error = "El atributo ImpPagado debe de exisitir"
                Return False
            End If

        End If

        If MetodoPago = "PPD" Then
            ' This tests the ImpSaldoInsoluto the caller supplied; the value is recomputed only at
            ' the end, after all checks pass.
            If ImpSaldoInsoluto = 0 Then
                msg_Error = "El atributo ImpSaldoInsoluto debe de existir"
                Return False
            End If
        End If
        ' Mirror of the first check: with MXN, a positive TipoCambioP is rejected.
        If MonedaP = "MXN" Then
            'valida tipo de cambio
            If Val(TipoCambioP) > 0 Then
                msg_Error = "El atributo TipoCambioP no debe de exisitir"
                Return False
            End If
        End If
        If MetodoPago = "PPD" Then
            ' A zero in any of the three counts as missing for a PPD payment.
            If NumParcialidad = 0 Or ImpSaldoAnt = 0 Or ImpSaldoInsoluto = 0 Then
                msg_Error = "El atribtuo NumParcialidad, ImpSaldoAnt y/o ImpSaldoInsoluto debe de exisitr"
                Return False
            End If
        End If
        ' On success the balance is updated: with ImpPagado 200 and ImpSaldoAnt 500,
        ' ImpSaldoInsoluto becomes 300; without ImpPagado, ImpSaldoAnt is instead reduced by
        ' Monto, converted from its string form.
        If ImpPagado > 0 Then
            ImpSaldoInsoluto = ImpSaldoAnt - ImpPagado
        Else
            ImpSaldoAnt = (ImpSaldoAnt - Monto)
        End If
        Return True

    End Function


End Class
