Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports SpreadsheetGear
Imports System.Net.Mail
Imports Jayrock.Json

Partial Public Class remote
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Checks one client row and stops at the first rule that fails, writing that rule's Spanish
    ''' message into respuesta and returning False. When it returns True, respuesta is left
    ''' untouched. Indexes 0 through 13 are always read, and index 14 is read only for the generic
    ''' foreign RFC, so the array needs at least 14 elements, or 15 in that case. The order of the
    ''' checks decides which message the caller sees when a row breaks several rules.
    ''' </summary>
    Public Function ValidaInsClienteExcel(values As String(), ByRef respuesta As String) As Boolean
        ' Aquí se hacen las validaciones
        Dim regexLetrasRfc As New Regex("^[A-Z&Ñ]{3,4}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]$")
        ' The pattern accepts 3 or 4 uppercase letters (including & and Ñ), a two-digit year,
        ' month 01-12, day 01-31, two alphanumerics and a final digit or A. For example,
        ' XEXX010101000 splits as XEXX, 01, 01, 01, 00, 0 and matches. Lowercase input fails
        ' because the pattern has no case option.
        Dim matchLetrasRfc As Match = regexLetrasRfc.Match(values(0))

        If Not matchLetrasRfc.Success Then
            respuesta = "El RFC (" + values(0) + "), No tiene el formato de RFC correcto."
            Return False
        ElseIf values(0).Equals("XEXX010101000") Then
            If String.IsNullOrEmpty(values(14)) Then ' values(14) = NumRegIdTrib
                respuesta = "El valor de donde se toma (NumRegIdTrib) se encuentra vacio, es obligatorio cuando el RFC es (XEXX010101000)."
                Return False
            End If
        End If

        ' Validar Nombre
        If String.IsNullOrEmpty(values(1)) Then
            respuesta = "El valor de donde se toma el Nombre del Cliente se encuentra vacio, Este Dato es Obligatorio."
            Return False
        End If

        ' Validar Telefono
        If String.IsNullOrEmpty(values(8)) Then ' values(8) = Telefono
            respuesta = "El valor de donde se toma el (Telefono Contacto) se encuentra vacio, Este Dato es Obligatorio."
            Return False
        End If

        ' Validar Correo
        Try
            ' The MailAddress constructor throws on null, empty or malformed addresses, so the
            ' parsed object itself is never used. The Catch below tells the empty case apart only
            ' to give a clearer message.
            Dim correo As New Net.Mail.MailAddress(values(2))
        Catch ex As Exception
            If String.IsNullOrEmpty(values(2)) Then
                respuesta = "El valor de donde se toma el Correo del Cliente se encuentra vacio, Este Dato es Obligatorio."
                Return False
            End If
            respuesta = "El Correo (" + values(2) + "), No tiene el formato correcto."
            Return False
        End Try

        ' El dato de credito de Dias
        If String.IsNullOrEmpty(values(3)) Then
            respuesta = "El valor de donde se toma (Credito Dias) del Cliente se encuentra vacio, Este Dato es Obligatorio."
            Return False
        Else
            ' The pattern takes digits only, with no sign, decimal point or spaces. For example,
            ' "30" passes while "30.5", "-1" and " 30" fail. In .NET, \d also matches other
            ' Unicode decimal digits.
            Dim regexCreditoCliente As New Regex("^\d+$")
            Dim matchCreditoCliente As Match = regexCreditoCliente.Match(values(3))

            If Not matchCreditoCliente.Success Then
                respuesta = "El valor de donde se toma (Credito Dias) (" + values(3) + "), No tiene el formato Numerico correcto."
                Return False
            End If
        End If

        ' Para el envio de correo
        If String.IsNullOrEmpty(values(6)) Then ' si values(6) = Envio_Correo está vacio
            respuesta = "El valor de donde se toma (Envio Correo) se encuentra vacio, es necesario para indicar si se enviara o No, las Alertas."
            Return False
        ElseIf values(6).Equals("1") Then ' si values(6) = Envio_Correo es igual a (1)
            If String.IsNullOrEmpty(values(4)) Then ' values(4) = InicioAlerta
                respuesta = "El valor de donde se toma (Inicio Alerta) se encuentra vacio, es obligatorio cuando (Envio Correo) esta activado."
                Return False
            Else
                ' Para insert en destinatariocliente se necesita campo numerico
                Dim regexInicioAlerta As New Regex("^\d+$")
                Dim matchInicioAlerta As Match = regexInicioAlerta.Match(values(4))

                If Not matchInicioAlerta.Success Then
                    respuesta = "El valor de donde se toma (Inicio Alerta) (" + values(4) + "), No tiene el formato Numerico correcto."
                    Return False
                End If
            End If

            ' Periodicidad uses the same digits-only rule as Inicio Alerta, and it is checked even
            ' when Inicio Alerta has already passed.
            If String.IsNullOrEmpty(values(5)) Then ' values(5) = Periodicidad
                respuesta = "El valor de donde se toma (Periodicidad) se encuentra vacio, es obligatorio cuando (Envio Correo) esta activado."
                Return False
            Else
                Dim regexPeriodicidad As New Regex("^\d+$")
                Dim matchPeriodicidad As Match = regexPeriodicidad.Match(values(5))

                If Not matchPeriodicidad.Success Then
                    respuesta = "El valor de donde se toma (Periodicidad) (" + values(5) + "), No tiene el formato Numerico correcto."
                    Return False
                End If
            End If
        End If

        ' La información para Banco es opcional, pero si se ingresó en el archivo, entonces hacemos estas validaciones para mapearlo posteriormente
        ' Si venía el RFC_Banco
        If Not String.IsNullOrEmpty(values(9)) Then ' values(9) = RFCBanco
            ' The block runs only when index 9 has a value. Inside it, index 10 is format-checked
            ' as an RFC and index 11 as an account number, and each check is skipped when its own
            ' cell is empty.
            If Not String.IsNullOrEmpty(values(10)) Then
                Dim regexLetrasRfcBanco As New Regex("^[A-Z&Ñ]{3,4}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]$")
                Dim matchLetrasRfcBanco As Match = regexLetrasRfcBanco.Match(values(10))

                If Not matchLetrasRfcBanco.Success Then
                    respuesta = "El RFC Banco (" + values(10) + "), No tiene el formato de RFC correcto."
                    Return False
                End If
            End If

            ' Para No_Cuenta
            If Not String.IsNullOrEmpty(values(11)) Then
                Dim regexCtaBanco As New Regex("^\d+$")
                Dim matchCtaBanco As Match = regexCtaBanco.Match(values(11))

                If Not matchCtaBanco.Success Then
                    respuesta = "El valor de donde se toma (No. Cuenta) (" + values(11) + "), No tiene el formato Numerico correcto."
                    Return False
                End If
                ' Count here is the number of characters in the string. For example, a 14-digit
                ' account fails while a 13-digit one passes, and the digits-only check has already
                ' run before this length limit.
                If values(11).Count > 13 Then
                    ' https://www.gob.mx/cms/uploads/attachment/file/113469/CFDI_33_CFDI_33.pdf 
                    ' 13 es el maximo soportado por el TFD - y es el caracter de "campo libre"
                    respuesta = "El valor de donde se toma (No. Cuenta) (" + values(11) + "), supera el maximo de caracteres permitido (13)."
                    Return False
                End If
            End If
        End If

        ' Unlike the bank data, the issuer RFC at index 13 is mandatory: an empty value fails the
        ' same pattern used for the client RFC.
        Dim regexLetrasRfcEmisor As New Regex("^[A-Z&Ñ]{3,4}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]$")
        Dim matchLetrasRfcEmisor As Match = regexLetrasRfcEmisor.Match(values(13))
        If Not matchLetrasRfcEmisor.Success Then ' values(13) = Rfc_Emisor
            respuesta = "El RFC Emisor (" + values(13) + "), No tiene el formato de RFC correcto."
            Return False
        End If

        ' Si el código llega hasta aquí, entonces todo lo que requiere validación y sea obligatorio se revisó y es correcto. Se hace insert
        Return True
    End Function

    ''' <summary>
    ''' Looks up the number of decimals for a currency code in the shared catalog, loading the
    ''' catalog first when it is empty. The search is a linear, case-sensitive match on the key.
    ''' When no key matches, decMoneda keeps whatever value the caller passed in, so callers must
    ''' set a default beforehand. Every path returns True.
    ''' </summary>
    Private Function getTotalDecimales(moneda As String, ByRef decMoneda As Integer) As Boolean
        If Monedas.DictCatMonedas.Count = 0 Then
            Monedas.CargaCatMonedas()
        End If

        For Each element As KeyValuePair(Of String, Integer) In Monedas.DictCatMonedas
            If element.Key.Equals(moneda) Then
                decMoneda = element.Value
                Exit For
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Rounds halves away from zero instead of to even. For example, 2.5 with 0 decimals gives 3
    ''' and -2.5 gives -3, where the default banker's rounding would give 2 and -2.
    ''' </summary>
    Public Function getRedondeo(decMonto As Double, intDecimales As Integer) As Double
        Try
            ' Math.Round throws when the decimal count is outside 0-15. In that case the amount
            ' comes back unrounded instead of raising an error.
            decMonto = Math.Round(decMonto, intDecimales, MidpointRounding.AwayFromZero)
        Catch ex As Exception
            Return decMonto
        End Try
        Return decMonto
    End Function

    ''' <summary>
    ''' Writes the issuer RFC list as a JSON object, with totalCount holding the row count as a
    ''' string and data holding one RFCEmisor entry per row, trimmed. When the data call fails,
    ''' nothing is written and the request is not ended here.
    ''' </summary>
    Public Sub loadRFCEmisor_Banco()
        Dim dt As New DataTable

        Dim stringWriter As New StringWriter()

        If DataAccess.loadRFCEmisor(dt) Then
            Using jsonWriter As New JsonTextWriter(stringWriter)
                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()
                    If dt.Rows.Count > 0 Then
                        For Each oRow As DataRow In dt.Rows
                            .WriteStartObject()
                            .WriteMember("RFCEmisor")
                            .WriteString(oRow("301rfc").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
            Response.ContentType = "text/html"
            Response.Write(stringWriter.ToString())
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Returns one page of the client's banks. totalCount is the full row count, while data holds
    ''' only rows start to start+limit-1. The start, limit and clienteId parameters must be present,
    ''' because Trim is called on each of them.
    ''' </summary>
    Public Sub loadBancosEditar()

        Dim clienteId As String
        Dim start As String = Request.Params("start").Trim()
        Dim limit As String = Request.Params("limit").Trim()
        clienteId = Request.Params("clienteId").Trim()


        Dim dt As New DataTable
        Dim stringWriter As New StringWriter()
        Dim jsonWriter As New JsonTextWriter(stringWriter)
        If DataAccess.loadBancosEditar(clienteId, dt) Then
            Using jsonWriter

                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()
                    If dt.Rows.Count > 0 Then

                        ' The page end is clamped to the table size by shrinking limit. For
                        ' example, with 7 rows, start 5 and limit 5, numReg is 10, so limit
                        ' becomes 5-3=2 and rows 5 and 6 are written. With start 10 the limit goes
                        ' negative, the loop does not run, and data comes back empty.
                        Dim numReg As Integer = CInt(start) + CInt(limit)
                        Dim totReg As Integer = dt.Rows.Count
                        If numReg > totReg Then
                            limit -= (numReg - totReg)
                        End If

                        For index As Integer = CInt(start) To (CInt(start) + CInt(limit) - 1)

                            .WriteStartObject()
                            .WriteMember("BANCO") : .WriteString(dt.Rows(index)("BANCO").ToString.Trim)
                            .WriteMember("RFCBANCO") : .WriteString(dt.Rows(index)("RFCBANCO").ToString.Trim)
                            .WriteMember("NOCUENTA") : .WriteString(dt.Rows(index)("NOCUENTA").ToString.Trim)
                            .WriteEndObject()
                        Next

                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
            Response.ContentType = "text/html"
            Response.Write(stringWriter.ToString())
            Response.End()
        End If
    End Sub

    Public Sub LoadAsignarParcialidad()
        Dim AsignarParcialidad As String = String.Empty
        ' A missing session value produces an empty response body instead of an error.
        AsignarParcialidad = If(Session("AsignarParcialidad") Is Nothing, String.Empty, Session("AsignarParcialidad").ToString())
        Response.ContentType = "text/html"
        Response.Write(AsignarParcialidad)
        Response.End()
    End Sub

    ''' <summary>
    ''' Answers with the first-column values of the payment's related documents, joined by commas,
    ''' inside a single-quoted object literal. When there are zero rows, the array has length 0 and
    ''' facturas is an empty string.
    ''' </summary>
    Public Sub getPagoEdit()
        Dim msg = String.Empty, pagoId As String
        pagoId = Request.Params("pagoId").Trim()
        Dim dt As New DataTable
        If DataAccess.getPagoEdit(pagoId, dt) Then

            Dim doctosIdrelacion(dt.Rows.Count - 1) As String
            For x As Integer = 0 To dt.Rows.Count - 1 Step 1
                doctosIdrelacion(x) = dt.Rows(x)(0)
            Next
            Dim documentos As String = String.Join(",", doctosIdrelacion)
            msg = "{ success: true, msg:'Relacion', facturas: '" & documentos & "'}"
        Else
            msg = "{ success:false, msg1:'1',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"

            log.Clase = "DataAccess"
            log.MetodoFuncion = "getPagoEdit"
            ' Single quotes are removed, and then vbCr and vbLf are removed, which strips every
            ' kind of line break before the data-access error is logged.
            log.Error = DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "")
            log.LogTxt()
        End If
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns the payment header rows as JSON. When the data call fails, the writer is never used,
    ''' so the response body is empty rather than an error object.
    ''' </summary>
    Public Sub loadInfoPago()
        Dim pagoId As String = Request.Params("pagoId").Trim()

        Dim dt As New DataTable
        Dim stringWriter As New StringWriter()
        Dim jsonWriter As New JsonTextWriter(stringWriter)
        If DataAccess.loadInfoPago(pagoId, dt) Then
            Using jsonWriter

                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()
                    If dt.Rows.Count > 0 Then

                        Dim fechaPago As String
                        For Each dr As DataRow In dt.Rows
                            fechaPago = dr("FechaPago").ToString().Trim()
                            ' FechaPago must be at least 8 characters long. Characters 0-3, 4-5
                            ' and 6-7 are joined with slashes, and anything after the eighth
                            ' character is dropped. A shorter value makes Substring throw.
                            fechaPago = fechaPago.Substring(0, 4) + "/" + fechaPago.Substring(4, 2) + "/" + fechaPago.Substring(6, 2)
                            .WriteStartObject()
                            .WriteMember("pagoId") : .WriteString(dr("pagoId").ToString().Trim())
                            .WriteMember("FechaPago") : .WriteString(fechaPago)
                            .WriteMember("FormaDePagoP") : .WriteString(dr("FormaDePagoP").ToString().Trim())
                            .WriteMember("MonedaP") : .WriteString(dr("MonedaP").ToString().Trim())
                            .WriteMember("Monto") : .WriteString(dr("Monto").ToString().Trim())
                            .WriteMember("TipoCambioP") : .WriteString(dr("TipoCambioP").ToString().Trim())
                            .WriteMember("NumOperacion") : .WriteString(dr("NumOperacion").ToString().Trim())
                            .WriteMember("bancoEmisor") : .WriteString(dr("bancoEmisor").ToString().Trim())
                            .WriteMember("RfcEmisorCtaOrd") : .WriteString(dr("RfcEmisorCtaOrd").ToString().Trim())
                            .WriteMember("CtaOrdenante") : .WriteString(dr("CtaOrdenante").ToString().Trim())
                            .WriteMember("RfcEmisorCtaBen") : .WriteString(dr("RfcEmisorCtaBen").ToString().Trim())
                            .WriteMember("CtaBeneficiario") : .WriteString(dr("CtaBeneficiario").ToString().Trim())
                            .WriteMember("comentario") : .WriteString(dr("comentario").ToString().Trim())
                            .WriteMember("bancoid") : .WriteString(dr("bancoid").ToString().Trim())
                            .WriteEndObject()
                        Next

                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
        End If
        Response.ContentType = "text/html"
        Response.Write(stringWriter.ToString())
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns the related-document lines of a payment, one JSON object per row with trimmed string
    ''' values. As in loadInfoPago, a failed data call leaves the response body empty.
    ''' </summary>
    Public Sub loadInfoDR()
        Dim pagoId As String = Request.Params("pagoId").Trim()

        Dim dt As New DataTable
        Dim stringWriter As New StringWriter()
        Dim jsonWriter As New JsonTextWriter(stringWriter)
        If DataAccess.loadInfoDR(pagoId, dt) Then
            Using jsonWriter

                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()
                    If dt.Rows.Count > 0 Then

                        For Each dr As DataRow In dt.Rows
                            .WriteStartObject()
                            .WriteMember("relacionId") : .WriteString(dr("relacionId").ToString().Trim())
                            .WriteMember("facturaId") : .WriteString(dr("facturaId").ToString().Trim())
                            .WriteMember("IdDocumento") : .WriteString(dr("IdDocumento").ToString().Trim())
                            .WriteMember("Serie") : .WriteString(dr("Serie").ToString().Trim())
                            .WriteMember("Folio") : .WriteString(dr("Folio").ToString().Trim())
                            .WriteMember("MonedaDR") : .WriteString(dr("MonedaDR").ToString().Trim())
                            .WriteMember("ImpPagado") : .WriteString(dr("ImpPagado").ToString().Trim())
                            .WriteMember("TipoCambioDR") : .WriteString(dr("TipoCambioDR").ToString().Trim())
                            .WriteMember("NumParcialidad") : .WriteString(dr("NumParcialidad").ToString().Trim())
                            .WriteMember("ImpSaldoAnt") : .WriteString(dr("ImpSaldoAnt").ToString().Trim())
                            .WriteEndObject()
                        Next

                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
        End If
        Response.ContentType = "text/html"
        Response.Write(stringWriter.ToString())
        Response.End()
    End Sub
End Class
