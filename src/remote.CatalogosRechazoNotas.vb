Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.IO
Imports System.Data.SqlClient

Partial Public Class remote
    Inherits System.Web.UI.Page

    Public Sub loadMoneda()
        Dim HayInfo As Boolean = New Boolean
        Dim daTable As New DataTable
        Dim strWriter As New IO.StringWriter
        HayInfo = DataAccess.loadMoneda(daTable)

        If HayInfo Then
            Using JsonWriter As New Jayrock.Json.JsonTextWriter(strWriter)
                With JsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(daTable.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If daTable.Rows.Count > 0 Then
                        For Each reg As DataRow In daTable.Rows
                            If Not reg.ItemArray(0).ToString.Equals("174") Then
                                .WriteStartObject()
                                .WriteMember("Id")
                                .WriteString(reg.Item("ID").ToString.Trim)
                                .WriteMember("descripcion")
                                .WriteString(reg.Item("MONEDA").ToString.Trim)
                                .WriteMember("decimales")
                                .WriteString(reg.Item("DECIM").ToString.Trim)
                                .WriteEndObject()
                            End If
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "text/html"
            Response.Write(strWriter.ToString)
            Response.End()
        End If
    End Sub

    Public Sub loadFormaPago()
        Dim HayInfo As Boolean = New Boolean
        Dim daTable As New DataTable
        Dim strWriter As New IO.StringWriter
        HayInfo = DataAccess.loadFormaPago(daTable)

        If HayInfo Then
            Using JsonWriter As New Jayrock.Json.JsonTextWriter(strWriter)
                With JsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(daTable.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If daTable.Rows.Count > 0 Then
                        For Each reg As DataRow In daTable.Rows
                            If Not reg.ItemArray(0).ToString.Equals("99") Then
                                .WriteStartObject()
                                .WriteMember("Id")
                                .WriteString(reg.Item("ID").ToString.Trim)
                                .WriteMember("descripcion")
                                .WriteString(reg.Item("ID").ToString.Trim + "-" + reg.Item("FORMA").ToString.Trim)
                                .WriteEndObject()
                            End If
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "text/html"
            Response.Write(strWriter.ToString)
            Response.End()
        End If
    End Sub

    Public Sub updRechazoPago()
        Dim result As String = String.Empty
        Try
            Dim pagoId As String = Request.Params("pagoId").Trim
            Dim motivo As String = Request.Params("motivo").Trim
            If (DataAccess.updRechazoPago(pagoId, motivo)) Then
                result = "{ success:true, msg1:'0',msg:'Pago Rechazado Correctamente.'}"
            Else
                result = "{ success:false, msg1:'0',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
                log.Clase = "DataAccess"
                log.MetodoFuncion = "updRechazoPago"
                log.Error = DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "")
                log.LogTxt()
            End If
        Catch ex As Exception
            result = "{ success:false, msg1:'0',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
            log.Clase = "remote"
            log.MetodoFuncion = "updRechazoPago"
            log.Error = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace(Chr(34), "")
            log.LogTxt()
        End Try
        Response.ContentType = "text/html"
        Response.Write(result)
        Response.End()
    End Sub

    Public Sub loadNotas()
        Dim HayInfo As Boolean = New Boolean
        Dim daTable As New DataTable
        Dim strWriter As New IO.StringWriter
        HayInfo = DataAccess.loadNotas(Session.Item("usrRfc"), Session.Item("usrRfc2"), daTable)
        If HayInfo Then

            If daTable.Rows.Count > 0 Then
                Using JsonWriter As New Jayrock.Json.JsonTextWriter(strWriter)
                    With JsonWriter
                        .WriteStartObject()
                        .WriteMember("totalCount")
                        .WriteString(daTable.Rows.Count.ToString)
                        .WriteMember("data")
                        .WriteStartArray()

                        If daTable.Rows.Count > 0 Then
                            For Each reg As DataRow In daTable.Rows
                                .WriteStartObject()
                                .WriteMember("ID")
                                .WriteString(reg.Item("FACTURAID").ToString.Trim)
                                .WriteMember("VERSION")
                                .WriteString(reg.Item("VERSION").ToString.Trim)
                                .WriteMember("SERIE")
                                .WriteString(reg.Item("SERIE").ToString.Trim)
                                .WriteMember("FOLIO")
                                .WriteString(reg.Item("FOLIO").ToString.Trim)
                                .WriteMember("UUID")
                                .WriteString(reg.Item("UUID").ToString.Trim)
                                .WriteMember("RFCEMISOR")
                                .WriteString(reg.Item("RFCEMISOR").ToString.Trim)
                                .WriteMember("NOMBREEMISOR")
                                .WriteString(reg.Item("NOMBREEMISOR").ToString.Trim)
                                .WriteMember("RFCRECEPTOR")
                                .WriteString(reg.Item("RFCRECEPTOR").ToString.Trim)
                                .WriteMember("NOMBRERECEPTOR")
                                .WriteString(reg.Item("NOMBRERECEPTOR").ToString.Trim)
                                .WriteMember("MONEDA")
                                .WriteString(reg.Item("MONEDA").ToString.Trim)
                                .WriteMember("TOTAL")
                                .WriteString(reg.Item("TOTAL").ToString.Trim)
                                .WriteMember("SALDO")
                                .WriteString(reg.Item("SALDO").ToString.Trim)
                                .WriteEndObject()
                            Next
                        End If

                        .WriteEndArray()
                        .WriteEndObject()
                    End With
                End Using

                Response.ContentType = "text/html"
                Response.Write(strWriter.ToString)
                Response.End()
            Else
                Response.ContentType = "text/html"
                Response.Write("{""totalCount"":""0"",""data"":[]}")
                Response.End()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Applies one or more credit notes to a single invoice. It checks every amount, inserts one
    ''' application row per note, then updates the invoice with the applied total. It always replies
    ''' with a success/msg1/msg object literal.
    ''' </summary>
    Public Sub aplicarNotasFactura()

        Dim resp As String = String.Empty
        Dim datosNota As String()
        Dim datosFactura As String()
        Dim facturaId As String
        ' These reads are outside the Try, so a missing notaCredito or factura parameter throws
        ' before any reply is built.
        Dim notaCredito As String = Request.Params("notaCredito").Trim
        Dim factura As String = Request.Params("factura").Trim
        Dim listaNotas As String()
        Dim saldo As Double = 0
        Dim saldoNota As String
        Dim saldo2 As Double = 0
        Dim saldoNota2 As Double = 0
        facturaId = String.Empty
        Dim totalNotas As String = String.Empty
        ' The status values are declared as strings but assigned numbers, which VB converts
        ' implicitly when assigning and passing them on.
        Dim estatusFactura As String = 0
        Dim estatusNota As String = 0
        Dim flagGenerarNueva As Boolean = True
        Dim notaId As String
        Dim metodoPago As String
        Try
            ' resp is still empty at this point, so this block always runs.
            If (String.IsNullOrEmpty(resp)) Then
                ' factura is one "&"-separated record. Field 0 is the invoice id, field 1 its
                ' balance and field 4 its currency; "|" is stripped from fields 1 and 4 before
                ' use.
                datosFactura = factura.Split("&")
                If (Not String.IsNullOrEmpty(datosFactura(1).Replace("|", ""))) Then
                    ' The balance is parsed as Decimal and widened to Double, so every later
                    ' comparison is done in Double. A field with too few parts or bad text throws
                    ' into the Catch.
                    saldo = CType(Decimal.Parse(datosFactura(1).Replace("|", "")), Double)
                    ' notaCredito is a "|"-separated list of note records. The empty entry after a
                    ' trailing "|" is skipped by the emptiness checks below.
                    listaNotas = notaCredito.Split("|")
                    For i = 0 To listaNotas.Length - 1
                        If (Not String.IsNullOrEmpty(listaNotas(i))) Then
                            datosNota = listaNotas(i).Split("&")
                            If Not String.IsNullOrEmpty(datosNota(1)) Then
                                Dim monedaNota As String = String.Empty
                                Dim monedaFactura As String = String.Empty
                                Dim tipoCambio As String = String.Empty
                                ' Each note record uses field 0 for the id, 1 for the amount to
                                ' apply, 4 for the note's balance, 5 for the exchange rate and 6
                                ' for the currency.
                                monedaNota = datosNota(6)
                                monedaFactura = datosFactura(4).Replace("|", "")
                                tipoCambio = datosNota(5)
                                ' A note in a different currency needs an exchange rate. Without
                                ' one, the whole request stops with a message naming that note,
                                ' and nothing has been written yet.
                                If Not (monedaNota.Equals(monedaFactura)) Then
                                    If (tipoCambio.Equals(String.Empty)) Then
                                        flagGenerarNueva = False
                                        resp = "{ success:false, msg1:'0',msg:'Es necesario capturar el tipo de cambio de la nota con Id: " + System.Web.HttpUtility.JavaScriptStringEncode(datosNota(0)) + " '}"
                                        Exit For
                                    Else
                                        ' The note amount is converted from the note's currency
                                        ' into the invoice's currency using the note's rate. Only
                                        ' the converted values add into saldo2.
                                        saldoNota2 = Monedas.convertirMonto(monedaNota, monedaFactura, Convert.ToDouble(datosNota(1)), Convert.ToDouble(tipoCambio))
                                        saldo2 = saldo2 + saldoNota2
                                    End If
                                Else
                                    saldoNota2 = Convert.ToDouble(datosNota(1))
                                    saldo2 = saldo2 + saldoNota2
                                End If
                            End If
                        End If
                    Next
                    If flagGenerarNueva Then
                        ' The summed, converted note amounts may not exceed the invoice balance.
                        ' Example: balance 1000 with notes of 300 and 200 gives saldo2 500, which
                        ' passes.
                        If (saldo2 > saldo) Then
                            resp = "{ success:false, msg1:'0',msg:'El total de las Notas no puede ser mayor al Saldo de la Factura. '}"
                        Else
                            If (flagGenerarNueva) Then
                                For i = 0 To listaNotas.Length - 1
                                    If Not (listaNotas(i).Equals(String.Empty)) Then
                                        ' Second check, run before any insert: each note's raw
                                        ' amount (field 1) must not exceed that note's own balance
                                        ' (field 4). The first note that breaks this is reported.
                                        If Convert.ToDouble(listaNotas(i).Split("&")(1)) > Convert.ToDouble(listaNotas(i).Split("&")(4)) Then
                                            flagGenerarNueva = False
                                            resp = "{ success:false, msg1:'1',msg:'El monto a aplicar de la nota de crédito con Id: " + System.Web.HttpUtility.JavaScriptStringEncode(listaNotas(i).Split("&")(0)) + " es mayor al saldo de la misma.'}"
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            ' The insert loop runs only once all the checks above have passed.
                            If (flagGenerarNueva) Then
                                For i = 0 To listaNotas.Length - 1
                                    datosNota = listaNotas(i).Split("&")
                                    If (Not String.IsNullOrEmpty(listaNotas(i))) Then
                                        notaId = datosNota(0)
                                        saldoNota = Convert.ToDouble(datosNota(1))
                                        totalNotas = CType(Decimal.Parse(datosNota(4)), String)
                                        facturaId = datosFactura(0)
                                        metodoPago = String.Empty
                                        ' The invoice status depends only on the overall totals,
                                        ' so it is the same for every note in this loop. It is 3
                                        ' when saldo2 is below the invoice balance (500 < 1000)
                                        ' and 2 when they are equal. saldo2 cannot be greater
                                        ' here, because the check above already rejected that.
                                        If saldo2 < saldo Then
                                            estatusFactura = 3
                                        ElseIf (saldo2 = saldo) Then
                                            estatusFactura = 2
                                        End If
                                        ' The note status compares the note's applied amount with
                                        ' its balance: 2 when only part is used (300 < 500) and 3
                                        ' when the whole balance is used.
                                        If CDbl(saldoNota) < CDbl(totalNotas) Then
                                            estatusNota = 2
                                        ElseIf (CDbl(saldoNota) = CDbl(totalNotas)) Then
                                            estatusNota = 3
                                        End If
                                        If (CDbl(saldoNota) > CDbl(totalNotas)) Then
                                            resp = "{ success:false, msg1:'0',msg:'El total de la Nota con facturaId: " + System.Web.HttpUtility.JavaScriptStringEncode(notaId) + ", no puede ser mayor al Saldo de la misma '}"
                                            Exit For
                                        Else
                                            ' The note's raw, unconverted amount is passed
                                            ' together with today's date as yyyyMMdd and the
                                            ' session user. A failed insert stops the loop and
                                            ' skips the invoice update below.
                                            If (Not DataAccess.insNotasFactura(notaId, CDbl(saldoNota), facturaId, metodoPago, estatusFactura, estatusNota, saldoNota, DateTime.Now.ToString("yyyyMMdd"), Session.Item("usuario"))) Then
                                                ' The data-layer error text has single quotes and
                                                ' all CR/LF removed so it fits inside the
                                                ' single-quoted msg.
                                                resp = "{ success:false, msg1:'1',msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
                                                flagGenerarNueva = False
                                                Exit For
                                            Else
                                                flagGenerarNueva = True
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            If (flagGenerarNueva) Then
                                ' The invoice is updated once, after all inserts, using the
                                ' converted total saldo2 and the status worked out in the loop.
                                If (DataAccess.updNotasFactura(facturaId, New Decimal(saldo2), estatusFactura)) Then
                                    resp = "{ success:true, msg1:'1',msg:'Notas de credito aplicadas correctamente'}"
                                Else
                                    resp = "{ success:false, msg:'0',msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
                                End If
                            End If
                        End If
                    End If
                Else
                    ' This branch is reached when the invoice balance field is empty after "|" is
                    ' removed.
                    resp = "{ success:false, msg1:'0',msg:'El total de las Notas no puede ser mayor al Saldo de la Factura '}"
                End If
            End If
        Catch ex As Exception
            ' Any parse, index or conversion error lands here and its message is returned with
            ' quotes and line breaks removed.
            resp = "{ success:false, msg1:'1',msg:'Exception " + ex.Message.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
        End Try
        ' A single reply is written for every outcome, then Response.End stops the page.
        Response.ContentType = "text/html"
        Response.Write(resp)
        Response.End()
    End Sub

    ''' <summary>
    ''' Applies one credit note to one or more invoices. It mirrors aplicarNotasFactura: check all
    ''' amounts, insert one row per invoice, then update the note with the applied total.
    ''' </summary>
    Public Sub aplicarFacturasNota()

        Dim resp As String = String.Empty
        Dim datosFactura As String()
        Dim datosNota As String()
        Dim facturaId As String = String.Empty
        ' As in aplicarNotasFactura, these reads are outside the Try, so a missing parameter
        ' throws before any reply exists.
        Dim factura As String = Request.Params("factura").Trim
        Dim notaCredito As String = Request.Params("nota").Trim
        Dim notaId As String = String.Empty
        Dim saldoNotaGuardar As String = String.Empty
        Dim saldoFactura As Decimal
        Dim tipoCambioFactura As String = String.Empty
        Dim listaFacturas As String()
        Dim saldoNota As Double = 0
        Dim saldo2 As Double = 0
        Dim saldoNota2 As Double = 0
        Dim estatusFactura As String = String.Empty
        Dim estatusNota As String = ""
        Dim flagGenerarNueva As Boolean = True
        Try
            If (String.IsNullOrEmpty(resp)) Then
                ' nota is one "&" record: field 0 is the note id, field 1 its balance and field 2
                ' its currency, with "|" stripped.
                datosNota = notaCredito.Split("&")
                If (Not String.IsNullOrEmpty(datosNota(1).Replace("|", ""))) Then
                    ' The balance is kept as text in saldoNotaGuardar. The comparisons with saldo2
                    ' below convert it back to a number under VB's implicit conversion rules.
                    saldoNotaGuardar = Convert.ToDouble(datosNota(1).Replace("|", ""))
                    notaId = datosNota(0)
                    ' Each invoice record uses field 0 for the id, 1 for the amount to apply, 2
                    ' for the exchange rate, 3 for the invoice balance and 4 for the currency.
                    listaFacturas = factura.Split("|")
                    For i = 0 To listaFacturas.Length - 1
                        If (Not String.IsNullOrEmpty(listaFacturas(i))) Then
                            datosFactura = listaFacturas(i).Split("&")
                            If Not String.IsNullOrEmpty(datosFactura(1)) Then
                                Dim monedaNota As String = String.Empty
                                Dim monedaFactura As String = String.Empty
                                Dim tipoCambio As String = String.Empty
                                monedaNota = datosNota(2).Replace("|", "")
                                monedaFactura = datosFactura(4)
                                tipoCambio = datosFactura(2)
                                ' An invoice in another currency needs its own exchange rate
                                ' (field 2). A missing rate stops the request before anything is
                                ' written.
                                If Not (monedaNota.Equals(monedaFactura)) Then
                                    If (String.IsNullOrEmpty(datosFactura(2))) Then
                                        flagGenerarNueva = False
                                        resp = "{ success:false, msg1:'0',msg:'Es necesario capturar el tipo de cambio de la nota con Id: " + System.Web.HttpUtility.JavaScriptStringEncode(datosFactura(0)) + " '}"
                                        Exit For
                                    Else
                                        ' Here the direction is reversed: the invoice amount is
                                        ' converted from the invoice's currency into the note's
                                        ' currency using the invoice's rate.
                                        saldoNota2 = Monedas.convertirMonto(monedaFactura, monedaNota, Convert.ToDouble(datosFactura(1)), Convert.ToDouble(tipoCambio))
                                        saldo2 = saldo2 + saldoNota2
                                    End If
                                Else
                                    saldoNota2 = Convert.ToDouble(datosFactura(1))
                                    saldo2 = saldo2 + saldoNota2
                                End If
                            End If
                        End If
                    Next
                    If flagGenerarNueva Then
                        ' The converted total for all invoices may not exceed the note's balance.
                        ' Example: balance 1000 with MXN invoices of 400 and 300 gives saldo2 700,
                        ' which passes.
                        If (saldo2 > saldoNotaGuardar) Then
                            resp = "{ success:false, msg1:'0',msg:'El total de las Facturas no puede ser mayor al Saldo de la Nota de Crédito. '}"
                        Else
                            If (flagGenerarNueva) Then
                                For i = 0 To listaFacturas.Length - 1
                                    If Not (listaFacturas(i).Equals(String.Empty)) Then
                                        ' Each invoice's raw amount (field 1) must not exceed that
                                        ' invoice's balance (field 3). The first invoice that
                                        ' breaks this is named in the reply.
                                        If Convert.ToDouble(listaFacturas(i).Split("&")(1)) > Convert.ToDouble(listaFacturas(i).Split("&")(3)) Then
                                            flagGenerarNueva = False
                                            resp = "{ success:false, msg1:'1',msg:'El monto a aplicar de la factura con Id: " + System.Web.HttpUtility.JavaScriptStringEncode(listaFacturas(i).Split("&")(0)) + " es mayor al saldo de la misma.'}"
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            If (flagGenerarNueva) Then
                                For i = 0 To listaFacturas.Length - 1
                                    datosFactura = listaFacturas(i).Split("&")
                                    If (Not String.IsNullOrEmpty(listaFacturas(i))) Then
                                        facturaId = datosFactura(0)
                                        saldoNota = Convert.ToDouble(datosFactura(1))
                                        tipoCambioFactura = datosFactura(2)
                                        saldoFactura = Convert.ToDouble(datosFactura(3))
                                        ' The note status uses the same codes as in
                                        ' aplicarNotasFactura: 2 when part of the balance is used
                                        ' (700 < 1000) and 3 when all of it is used.
                                        If saldo2 < saldoNotaGuardar Then
                                            estatusNota = 2
                                        ElseIf (saldo2 = saldoNotaGuardar) Then
                                            estatusNota = 3
                                        End If
                                        ' The invoice status is worked out per invoice: 2 when the
                                        ' amount clears the whole balance (400 of 400) and 3 when
                                        ' it does not (300 of 900).
                                        If saldoNota < saldoFactura Then
                                            estatusFactura = 3
                                        ElseIf (saldoNota = saldoFactura) Then
                                            estatusFactura = 2
                                        End If
                                        If (saldoNota > saldoFactura) Then
                                            resp = "{ success:false, msg1:'0',msg:'El total de la Nota con facturaId: " + System.Web.HttpUtility.JavaScriptStringEncode(notaId) + ", no puede ser mayor al Saldo de la misma '}"
                                            Exit For
                                        Else
                                            ' The raw amount is passed along with the invoice's
                                            ' exchange rate text, today's date as yyyyMMdd and the
                                            ' session user. A failed insert stops the loop and
                                            ' skips updNota.
                                            If (Not DataAccess.insFacturasNota(notaId, New Decimal(saldoNota), facturaId, tipoCambioFactura, estatusFactura, estatusNota, saldoNota, DateTime.Now.ToString("yyyyMMdd"), Session.Item("usuario"))) Then
                                                resp = "{ success:false, msg:'0',msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
                                                flagGenerarNueva = False
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            If (flagGenerarNueva) Then
                                ' The note is updated once, with the converted total saldo2 and
                                ' the status set in the loop. In the example that is 700 with
                                ' status 2.
                                If (DataAccess.updNota(notaId, New Decimal(saldo2), estatusNota)) Then
                                    resp = "{ success:true, msg1:'1',msg:'Notas de credito aplicadas correctamente'}"
                                Else
                                    resp = "{ success:false, msg:'0',msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
                                End If
                            End If
                        End If
                    End If
                Else
                    ' This branch is reached when the note's balance field is empty after "|" is
                    ' removed.
                    resp = "{ success:false, msg1:'0',msg:'El total de las Notas no puede ser mayor al Saldo de la Factura '}"
                End If
            End If
        Catch ex As Exception
            resp = "{ success:false, msg1:'1',msg:'Exception " + ex.Message.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
        End Try
        ' As with every method here, one reply is written with a text/html type and the request is
        ' ended.
        Response.ContentType = "text/html"
        Response.Write(resp)
        Response.End()
    End Sub
End Class
