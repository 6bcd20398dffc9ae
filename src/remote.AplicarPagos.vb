Imports Jayrock.Json
Imports System.IO
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text
Imports System
Imports System.Threading

Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing

Imports CFDI32
Imports SpreadsheetGear
Partial Public Class remote
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds the grid JSON for one payment applied to several invoices and stores it in the
    ''' session under "AsignarParcialidad", replacing any grid left there by this method or by
    ''' FillAsignarParcialidad_PagosAFactura. Each invoice becomes one row that repeats every
    ''' payment field beside that invoice's amount, balance and currency. pdfName fills
    ''' nombreArchivo on every row, and aplicarFacturasAPago passes "Pendiente".
    ''' </summary>
    Public Sub FillAsignarParcialidad_FacturasAPago(ByVal Pagos As Pagos, ByVal Factura As List(Of Facturas), ByVal pdfName As String)
        Dim stringWriterPagosAFactura As New StringWriter
        Using writer As New JsonTextWriter(stringWriterPagosAFactura)
            With writer
                .WriteStartObject()
                .WriteMember("totalCount")
                ' totalCount is written as text, not as a JSON number, and counts the invoices,
                ' one row each.
                .WriteString(Factura.Count)
                .WriteMember("data")
                .WriteStartArray()

                ' With an empty invoice list the data array stays empty and totalCount is "0".
                For j As Integer = 0 To Factura.Count - 1 Step 1

                    .WriteStartObject()
                    .WriteMember("LlavePago")
                    .WriteString(Pagos.LlavePago)
                    .WriteMember("noOperacion")
                    .WriteString(Pagos.noOperacion)
                    .WriteMember("formaPago")
                    .WriteString(Pagos.formaPago)
                    .WriteMember("monto")
                    .WriteString(Pagos.monto)
                    .WriteMember("moneda")
                    .WriteString(Pagos.moneda)
                    .WriteMember("APLICAMONTO")
                    .WriteString(Factura(j).APLICAMONTO)
                    .WriteMember("parcialidad")
                    ' Every row is reported as installment 1, since each invoice receives a single
                    ' share of this one payment.
                    .WriteString("1")
                    .WriteMember("SALDO")
                    .WriteString(Factura(j).SALDO)
                    .WriteMember("serie")
                    .WriteString(Factura(j).SERIE)
                    .WriteMember("folio")
                    .WriteString(Factura(j).FOLIO)
                    .WriteMember("fechaEmision")
                    .WriteString(Factura(j).FECHA)
                    .WriteMember("uuid")
                    .WriteString(Factura(j).UUID)
                    .WriteMember("nombreArchivo")
                    .WriteString(pdfName)
                    .WriteMember("facturaId")
                    .WriteString(Factura(j).ID)
                    .WriteMember("bancoid")
                    .WriteString(Pagos.bancoid)
                    .WriteMember("tipoCambio")
                    .WriteString(Pagos.tipoCambio)
                    .WriteMember("comentario")
                    .WriteString(Pagos.comentario)
                    .WriteMember("fecha")
                    .WriteString(Pagos.fecha)
                    .WriteMember("rfcCuentaBen")
                    .WriteString(Pagos.rfcCuentaBen)
                    .WriteMember("cuentaBeneficiario")
                    .WriteString(Pagos.cuentaBeneficiario)
                    .WriteMember("bancoEmisor")
                    .WriteString(Pagos.bancoEmisor)
                    .WriteMember("rfcBancoEmisor")
                    .WriteString(Pagos.rfcBancoEmisor)
                    .WriteMember("cuentaOrdenante")
                    .WriteString(Pagos.cuentaOrdenante)
                    .WriteMember("MONEDADR")
                    .WriteString(Factura(j).MONEDADR)
                    .WriteMember("TIPOCAMBIODR")
                    .WriteString(Factura(j).TIPOCAMBIODR)
                    .WriteEndObject()


                Next
                .WriteEndArray()
                .WriteEndObject()
            End With
        End Using

        ' HttpSessionState.Add overwrites an existing item of the same name, so only the most
        ' recent grid survives.
        Session.Add("AsignarParcialidad", stringWriterPagosAFactura.ToString())

    End Sub
    ''' <summary>
    ''' Stores one payment, then links it to each invoice of the grid and answers with a JSON reply
    ''' holding success and msg. It needs the payment PDF that aplicarFacturasAPago or loadFilePagos
    ''' kept in Data.PDFPagosPorUsuario under the user id and the payment's LlavePago. If either key
    ''' is missing, the dictionary lookup throws and the reply is the generic internal error.
    ''' </summary>
    Public Sub ConfirmaAplicarFacturasAPago()
        Dim message As String = String.Empty
        ' The es-MX culture is forced with "." as decimal separator and "," as group separator, so
        ' numeric conversions read an amount such as "1,234.50" as one thousand two hundred
        ' thirty-four and a half.
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-MX")
        Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
        Try
            Dim json As String = Request.Params("json").Trim
            Dim indexLlave As Integer = json.IndexOf("{")
            Dim indexLlave2 As Integer = json.LastIndexOf("}")
            ' With the opening brace at index 0, as in a trimmed JSON object, this keeps the text
            ' between the outermost braces. Removing the "detalles" key then leaves the body of
            ' its array, which is wrapped in brackets again below.
            json = json.Substring(indexLlave + 1, indexLlave2 - 1)
            ' Renaming facturaId to ID lets the same array bind to the Facturas type, whose key
            ' member is ID.
            json = json.Replace(Chr(34) & "detalles" & Chr(34) & ":", "").Replace("facturaId", "ID")
            json = "[" & json & "]"
            Dim ListPagos As New List(Of Pagos)
            Dim stream2 As New MemoryStream(Encoding.Unicode.GetBytes(json))
            Dim ser2 As New Json.DataContractJsonSerializer(ListPagos.GetType())
            ' The same JSON text is deserialized twice, once as payments and once as invoices.
            ' Each type picks up only the members it declares, so row i of both lists comes from
            ' the same element.
            ListPagos = ser2.ReadObject(stream2)
            stream2.Close()
            stream2.Dispose()
            Dim ListFacturas As New List(Of Facturas)
            Dim stream As New MemoryStream(System.Text.Encoding.Unicode.GetBytes(json))
            Dim ser As New Json.DataContractJsonSerializer(ListFacturas.GetType())
            ListFacturas = ser.ReadObject(stream)
            stream.Close()
            stream.Dispose()

            Dim dt As New DataTable
            Dim userId As String = Session("usrId").ToString()
            Dim dic As Dictionary(Of String, Byte()) = Data.PDFPagosPorUsuario(userId)
            ' Only the first row's payment data is used, because every row built by
            ' FillAsignarParcialidad_FacturasAPago repeats the same payment.
            Dim file As Byte() = dic(ListPagos(0).LlavePago)
            ' insFacturasAPago is expected to fill dt with the new payment's PAGOID. A False
            ' return is logged with DataAccess._daError.
            Dim flag As Boolean = DataAccess.insFacturasAPago(file, ListPagos(0), dt)

            If flag Then
                Dim PAGOID As String = dt.Rows(0)("PAGOID").ToString()
                For i As Integer = 0 To ListFacturas.Count - 1
                    ' flag is inverted here: True now means an update failed, which stops the loop
                    ' at the first invoice that could not be linked.
                    flag = Not DataAccess.updFacturasAPago(ListFacturas(i), PAGOID, ListPagos(0))
                    If flag Then
                        Exit For
                    End If
                Next
                ' A True flag after the loop means an invoice update failed. False means all of
                ' them succeeded, or there were no invoices.
                If flag Then
                    message = "{ success:false, msg1:'0',msg:'No se pudo aplicar el pago, favor de validar, Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
                    log.Clase = "DataAccess"
                    log.MetodoFuncion = "updFacturasAPago"
                    log.Error = DataAccess._daError
                    log.LogTxt()
                Else
                    message = "{ success:true, msg1:'0',msg:'Pago Cargado Correctamente.'}"
                    ' After success the user's held PDFs are dropped, so a later payment cannot
                    ' pick them up.
                    If Data.PDFPagosPorUsuario.ContainsKey(userId) Then
                        Data.PDFPagosPorUsuario.Remove(userId)
                    End If
                End If
            Else
                message = "{ success:false, msg1:'0',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
                log.Clase = "DataAccess"
                log.MetodoFuncion = "insFacturaAPagos"
                log.Error = DataAccess._daError
                log.LogTxt()
            End If

        Catch ex As Exception
            message = "{ success:false, msg1:'0',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
            log.Clase = "remote"
            log.MetodoFuncion = "ConfirmaAplicarFacturasAPago"
            ' Quotes and line breaks are stripped so the error text fits a single-line log entry.
            log.Error = ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(Chr(34), "")
            log.LogTxt()
        End Try
        Response.ContentType = "text/html"
        Response.Write(message)
        ' Response.End stops the page here, so nothing is written after the JSON.
        Response.End()
    End Sub

    ''' <summary>
    ''' Checks that the payments in the json parameter, converted into one invoice's currency, do
    ''' not exceed that invoice's balance. If they pass, it builds the grid through
    ''' FillAsignarParcialidad_PagosAFactura. The facturaId parameter carries the invoice as
    ''' pipe-separated fields in this order: id, balance, currency, series, folio, issue date and
    ''' UUID. Fewer than seven fields throw and give the internal-error reply.
    ''' </summary>
    Public Sub aplicarPagosAFactura()
        Dim message As String = String.Empty
        If Not String.IsNullOrEmpty(Session("usuario")) Then
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-MX")
            Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
            Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
            Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
            Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
            Try
                ' Every "&" is removed before splitting, so a trailing "&" after the field list
                ' does not end up in the UUID.
                Dim facturaId As String = Request.Params("facturaId").Trim.Replace("&", "").Split("|")(0)
                Dim saldoFactura As String = Request.Params("facturaId").Trim.Replace("&", "").Split("|")(1)
                Dim monedaFactura As String = Request.Params("facturaId").Trim.Replace("&", "").Split("|")(2)
                Dim serie As String = Request.Params("facturaId").Trim.Replace("&", "").Split("|")(3)
                Dim folio As String = Request.Params("facturaId").Trim.Replace("&", "").Split("|")(4)
                Dim fechaEmision As String = Request.Params("facturaId").Trim.Replace("&", "").Split("|")(5)
                Dim uuid As String = Request.Params("facturaId").Trim.Replace("&", "").Split("|")(6)
                Dim cadena As String
                cadena = Request.Params("json").Trim
                Dim indexLlave As Integer = cadena.IndexOf("{")
                Dim indexLlave2 As Integer = cadena.LastIndexOf("}")
                cadena = cadena.Substring(indexLlave + 1, indexLlave2 - 1)
                cadena = cadena.Replace(Chr(34) & "detalles" & Chr(34) & ":", "")
                cadena = "[" & cadena & "]"
                Dim ListPagos As New List(Of Pagos)
                Dim stream As New MemoryStream(Encoding.Unicode.GetBytes(cadena))
                Dim ser As New Json.DataContractJsonSerializer(ListPagos.GetType())
                ListPagos = ser.ReadObject(stream)
                stream.Close()
                stream.Dispose()

                Dim montofinal As Double
                Dim tipoCambio As String = String.Empty
                Dim montos As List(Of String) = New List(Of String)
                montofinal = 0
                Dim decimales As Integer = 0
                Dim montoAplicarF As Decimal = 0
                ' "MN" is treated as the same currency as "MXN", so a payment in MXN is not
                ' converted against an invoice marked MN.
                If monedaFactura = "MN" Then
                    monedaFactura = "MXN"
                End If
                For i As Integer = 0 To ListPagos.Count - 1
                    ' A payment in a currency other than the invoice's is converted with
                    ' convertirMontoFinal("Pagos"), which multiplies. For an MXN invoice the
                    ' payment's own rate is used and its tipoCambioDR is set to 1, so 100 USD at
                    ' 17.5 gives 1750 MXN. For any other invoice currency the rate typed as
                    ' tipoCambioDR is used.
                    If ListPagos(i).moneda <> monedaFactura Then
                        If monedaFactura = "MXN" Then
                            ListPagos(i).tipoCambioDR = 1
                            tipoCambio = ListPagos(i).tipoCambio
                        Else
                            tipoCambio = ListPagos(i).tipoCambioDR
                        End If
                        ' An empty rate stops the loop with a message that names the payment by
                        ' its position, counting from 1.
                        If Not String.IsNullOrEmpty(tipoCambio.ToString()) Then
                            montofinal = Monedas.convertirMontoFinal("Pagos", Convert.ToDouble(ListPagos(i).monto), Convert.ToDouble(tipoCambio))
                        Else
                            message = "{ success:false, msg1:'1',msg:'Es necesario capturar el <b>Tipo de Cambio DR</b> del pago numero " & i + 1 & "'}"
                            Exit For
                        End If
                    Else
                        montofinal = Convert.ToDouble(ListPagos(i).monto)
                    End If
                    ' The invoice currency's decimals, taken through getTotalDecimales into
                    ' decimales, drive both the rounding and the formatted amount kept in montos,
                    ' so stored and shown values agree.
                    getTotalDecimales(monedaFactura, decimales)
                    montofinal = getRedondeo(montofinal, decimales)
                    montos.Add(FormatNumber(montofinal, decimales))
                    ' montoAplicarF accumulates the rounded amounts of all payments, in the
                    ' invoice's currency, for the balance check below.
                    montoAplicarF = Convert.ToDouble(montoAplicarF) + montofinal
                Next

                If String.IsNullOrEmpty(message) Then
                    Dim saldo As Decimal = CDec(saldoFactura)
                    ' Equality is allowed: payments that sum exactly to the balance pass.
                    If montoAplicarF > saldo Then
                        ' The currency text is HTML-encoded because the message is shown as HTML
                        ' on the client.
                        Dim monedaTexto As String = HttpUtility.HtmlEncode(monedaFactura)
                        message = "{ success:false, msg1:'1',msg:'La suma de los pagos (<b>" & FormatNumber(montoAplicarF, decimales) & " " & monedaTexto & "</b>) no debe ser mayor al saldo de la factura (<b>" & FormatNumber(saldo, decimales) & " " & monedaTexto & "</b>)'}"
                    End If
                    If String.IsNullOrEmpty(message) Then
                        ' montos holds one formatted amount per payment in list order, which
                        ' FillAsignarParcialidad_PagosAFactura relies on to match each APLICAMONTO
                        ' to its row.
                        FillAsignarParcialidad_PagosAFactura(ListPagos, facturaId, saldoFactura, monedaFactura, serie, folio, fechaEmision, uuid, montos)
                        message = "{ success:true, msg:'correcto'}"
                    End If
                End If

            Catch ex As Exception
                message = "{ success:false, msg1:'0',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
                log.Clase = "remote"
                log.MetodoFuncion = "aplicarPagosAFactura"
                log.Error = ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(Chr(34), "")
                log.LogTxt()
            End Try
        Else
            ' msg1 '-1' tells the client the session has expired, as opposed to '0' and '1'.
            message = "{ success:false, msg1:'-1',msg:'La Session de Usuario ha finalizado por falta de actividad'}"
        End If
        Response.ContentType = "text/html"
        Response.Write(message)
        Response.End()
    End Sub
    ''' <summary>
    ''' Builds the grid JSON for several payments applied to one invoice and stores it in the
    ''' session under "AsignarParcialidad". Row i takes payment i's fields and the amount
    ''' ListMontosAplicarPagos(i), so both lists must have the same length and order. The invoice's
    ''' fields, balance and currency repeat on every row.
    ''' </summary>
    Public Sub FillAsignarParcialidad_PagosAFactura(ByVal pagos As List(Of Pagos), ByVal facturaId As String, ByVal saldo As String, ByVal monedaFactura As String, ByVal serie As String, ByVal folio As String, ByVal fechaEmision As String, ByVal uuid As String, ByVal ListMontosAplicarPagos As List(Of String))
        Dim stringWriterPagosAFactura As New StringWriter
        Using writer As New JsonTextWriter(stringWriterPagosAFactura)
            With writer
                .WriteStartObject()
                .WriteMember("totalCount")
                .WriteString(pagos.Count)
                .WriteMember("data")
                .WriteStartArray()

                For i As Integer = 0 To pagos.Count - 1 Step 1

                    .WriteStartObject()
                    .WriteMember("LlavePago")
                    .WriteString(pagos(i).LlavePago)
                    .WriteMember("noOperacion")
                    .WriteString(pagos(i).noOperacion)
                    .WriteMember("formaPago")
                    .WriteString(pagos(i).formaPago)
                    .WriteMember("monto")
                    .WriteString(pagos(i).monto)
                    .WriteMember("moneda")
                    .WriteString(pagos(i).moneda)
                    .WriteMember("APLICAMONTO")
                    .WriteString(ListMontosAplicarPagos(i))
                    .WriteMember("parcialidad")
                    ' Payments are numbered as installments 1, 2, 3 and so on, in list order.
                    .WriteString(i + 1)
                    .WriteMember("SALDO")
                    .WriteString(saldo)
                    .WriteMember("serie")
                    .WriteString(serie)
                    .WriteMember("folio")
                    .WriteString(folio)
                    .WriteMember("fechaEmision")
                    .WriteString(fechaEmision)
                    .WriteMember("uuid")
                    .WriteString(uuid)
                    .WriteMember("nombreArchivo")
                    .WriteString(pagos(i).nombreArchivo)
                    .WriteMember("facturaId")
                    .WriteString(facturaId)
                    .WriteMember("bancoid")
                    .WriteString(pagos(i).bancoid)
                    .WriteMember("tipoCambio")
                    .WriteString(pagos(i).tipoCambio)
                    .WriteMember("comentario")
                    .WriteString(pagos(i).comentario)
                    .WriteMember("fecha")
                    .WriteString(pagos(i).fecha)
                    .WriteMember("rfcCuentaBen")
                    .WriteString(pagos(i).rfcCuentaBen)
                    .WriteMember("cuentaBeneficiario")
                    .WriteString(pagos(i).cuentaBeneficiario)
                    .WriteMember("bancoEmisor")
                    .WriteString(pagos(i).bancoEmisor)
                    .WriteMember("rfcBancoEmisor")
                    .WriteString(pagos(i).rfcBancoEmisor)
                    .WriteMember("cuentaOrdenante")
                    .WriteString(pagos(i).cuentaOrdenante)
                    .WriteMember("MONEDADR")
                    ' MONEDADR is the invoice currency after the caller has normalized "MN" to
                    ' "MXN".
                    .WriteString(monedaFactura)
                    .WriteMember("TIPOCAMBIODR")
                    .WriteString(pagos(i).tipoCambioDR)
                    .WriteEndObject()


                Next
                .WriteEndArray()
                .WriteEndObject()
            End With
        End Using

        Session.Add("AsignarParcialidad", stringWriterPagosAFactura.ToString())
    End Sub
    ''' <summary>
    ''' Stores each payment of the grid against its invoice, pairing row i of the payments with row
    ''' i of the invoices parsed from the same JSON. Each payment takes its own PDF from the user's
    ''' entry in Data.PDFPagosPorUsuario by its LlavePago. A missing PDF throws and gives the
    ''' internal-error reply.
    ''' </summary>
    Public Sub ConfirmaAplicarPagosAFactura()
        Dim message As String = String.Empty
        Try
            Dim json As String = Request.Params("json").Trim
            Dim indexLlave As Integer = json.IndexOf("{")
            Dim indexLlave2 As Integer = json.LastIndexOf("}")
            json = json.Substring(indexLlave + 1, indexLlave2 - 1)
            json = json.Replace(Chr(34) & "detalles" & Chr(34) & ":", "").Replace("facturaId", "ID")
            json = "[" & json & "]"
            Dim ListPagos As New List(Of Pagos)
            Dim stream2 As New MemoryStream(Encoding.Unicode.GetBytes(json))
            Dim ser2 As New Json.DataContractJsonSerializer(ListPagos.GetType())
            ListPagos = ser2.ReadObject(stream2)
            stream2.Close()
            stream2.Dispose()
            Dim ListFacturas As New List(Of Facturas)
            Dim stream As New MemoryStream(System.Text.Encoding.Unicode.GetBytes(json))
            Dim ser As New Json.DataContractJsonSerializer(ListFacturas.GetType())
            ListFacturas = ser.ReadObject(stream)
            stream.Close()
            stream.Dispose()
            ' flag ends True only when the loop reaches its end with the last insert succeeding.
            ' With an empty array no row is stored, the reply body is empty and the PDFs are kept.
            Dim flag As Boolean = False
            Dim userId As String = Session("usrId").ToString()
            Dim dic As Dictionary(Of String, Byte()) = Data.PDFPagosPorUsuario(userId)
            For i As Integer = 0 To ListPagos.Count - 1
                Dim file As Byte() = dic(ListPagos(i).LlavePago)
                ' The loop stops at the first failed insert, and the reply then reports that
                ' failure even if earlier payments were stored.
                If Not DataAccess.insFacturaAPagos(ListFacturas(i), file, ListPagos(i)) Then
                    message = "{ success:false, msg1:'0',msg:'No se pudo aplicar el pago, favor de validar, Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
                    log.Clase = "DataAccess"
                    log.MetodoFuncion = "insFacturaAPagos"
                    log.Error = DataAccess._daError.Replace("'", "").Replace(Chr(13), "").Replace(Chr(13) & Chr(10), "").Replace(Chr(10), "")
                    log.LogTxt()
                    flag = False
                    Exit For
                Else
                    ' message is overwritten on each success, so the success text is whatever the
                    ' last payment left.
                    message = "{ success:true, msg:'Pago Cargado Correctamente'}"
                    flag = True
                End If
            Next
            ' The held PDFs are released only after a fully successful run, so they remain
            ' available after a failure.
            If flag Then
                If Data.PDFPagosPorUsuario.ContainsKey(userId) Then
                    Data.PDFPagosPorUsuario.Remove(userId)
                End If
            End If
        Catch ex As Exception
            message = "{ success:false, msg1:'0',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
            log.Clase = "remote"
            log.MetodoFuncion = "ConfirmaAplicarPagosAFactura"
            log.Error = ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(Chr(34), "")
            log.LogTxt()
        End Try
        Response.ContentType = "text/html"
        Response.Write(message)
        Response.End()
    End Sub
End Class
