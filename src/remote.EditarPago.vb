' Validates an edited payment posted as the JSON request value jsonPagos, saves it, and replies
' with a JavaScript-style object literal. updEditPago reads the JSON twice: once as a DataSet for
' the checks, and once as XML under a root named Pagos, which is what DataAccess.updEditPago
' receives. The checks run in order. Each related document's ImpPagado may not exceed its
' ImpSaldoAnt. A rate must be present whenever a document's currency differs from the payment's.
' The converted, rounded sum may not exceed the payment Monto. The first failure fills msg and
' later steps are skipped. msg1 is '-1' for an ended session, '1' for validation and unexpected
' errors, and '0' for the save outcome.
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Imports System.Data.SqlClient

Imports System.Globalization
Imports Ionic.Zip

Partial Public Class remote
    Inherits System.Web.UI.Page

    Public Sub updEditPago()

        Dim msg As String = String.Empty

        ' A missing key and the empty value Start.aspx seeds both count as no session.
        If Not String.IsNullOrEmpty(Session("usuario")) Then
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

            Try

                ' The JSON must contain tables named Pago and DoctoRelacionado, and dt.Rows(0) is
                ' the one payment row used throughout. A missing table or an empty Pago table
                ' makes the lines below throw, which ends in the Catch.
                Dim Pago As DataSet = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataSet)(Request.Params("jsonPagos"))

                Dim xmlJsonPago As String = ""

                ' This XML comes from the raw request text, so the edits made to DataSet rows
                ' below, such as MN to MXN and TipoCambioDR set to 1, do not appear in what is
                ' saved.
                xmlJsonPago = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(Request.Params("jsonPagos").Trim(), "Pagos").OuterXml()

                Dim dt As DataTable = Pago.Tables("Pago")
                Dim dtDoctoRelacionado As DataTable = Pago.Tables("DoctoRelacionado")

                Dim decimalesPagos As Integer = 0
                Dim cntRowsDR As Integer = 0

                For Each drDR As DataRow In dtDoctoRelacionado.Rows

                    cntRowsDR += 1

                    ' The comparison runs per row before any currency conversion. Example:
                    ' ImpSaldoAnt 100 with ImpPagado 100.01 stops the loop, and the message
                    ' reports the row's 1-based position from cntRowsDR.
                    If (Convert.ToDouble(drDR("ImpPagado")) > Convert.ToDouble(drDR("ImpSaldoAnt"))) Then
                        getTotalDecimales(drDR("MonedaDR"), decimalesPagos)
                        msg = "{ success:false, msg1:'1',msg:'<b>Documento Relacionado: " + cntRowsDR.ToString + "</b><br>El ImpPagado no debe ser mayor al ImpSaldoAnt<br><br>ImpSaldoAnt: <b>" + TextoMensaje(drDR("ImpSaldoAnt")) + " " + TextoMensaje(drDR("MonedaDR")) + "</b><br>ImpPagado: <b>" + FormatNumber(Convert.ToDouble(drDR("ImpPagado")), decimalesPagos) + " " + TextoMensaje(drDR("MonedaDR")) + "</b>'}"
                        Exit For
                    End If

                Next



                If String.IsNullOrEmpty(msg) Then

                    Dim _ImpPagadoDR As Decimal = 0
                    Dim _TotalImpPagado As Decimal = 0
                    Dim tipoCambio As String = String.Empty
                    Dim cntRows As Integer = 0

                    For Each drDR As DataRow In dtDoctoRelacionado.Rows

                        cntRows += 1

                        If Object.Equals(drDR("MonedaDR"), "MN") Then
                            drDR("MonedaDR") = "MXN"
                        End If

                        ' MonedaP is compared with the document currency only after "MN" is
                        ' normalized to "MXN". When they differ, an MXN document uses the
                        ' payment's TipoCambioP as its rate; any other document uses its own
                        ' TipoCambioDR.
                        If (dt.Rows(0)("MonedaP") <> drDR("MonedaDR").ToString()) Then

                            If (String.Equals(drDR("MonedaDR").ToString(), "MXN")) Then
                                drDR("TipoCambioDR") = 1
                                tipoCambio = dt.Rows(0)("TipoCambioP").ToString()
                            Else
                                tipoCambio = drDR("TipoCambioDR").ToString()
                            End If

                            ' An empty rate stops the loop with a message naming the row;
                            ' otherwise Monedas.convertirMontoFinal turns the row's ImpPagado into
                            ' the amount added to the total.
                            If Not String.IsNullOrEmpty(tipoCambio) Then
                                _ImpPagadoDR = Monedas.convertirMontoFinal("Facturas", Convert.ToDouble(drDR("ImpPagado").ToString()), Convert.ToDouble(tipoCambio))
                            Else
                                msg = "{ success:false, msg1:'1',msg:'No se registro TipoCambioDR del Doctumento Relacionado (<b>" + cntRows.ToString + "</b>), Este dato es requerido cuando la moneda del Documento Relacionado es distinta de la moneda de Pago '}"
                                Exit For
                            End If

                        Else
                            _ImpPagadoDR = Convert.ToDouble(drDR("ImpPagado").ToString())
                        End If
                        ' _ImpPagadoDR holds only the current row's amount. The running sum is
                        ' _TotalImpPagado.
                        _TotalImpPagado += _ImpPagadoDR
                    Next

                    If String.IsNullOrEmpty(msg) Then

                        ' The total goes through getRedondeo with the payment currency's decimals
                        ' before the comparison. The test is strict, so a total equal to Monto
                        ' (100 against 100) passes and 100.01 fails.
                        getTotalDecimales(CStr(dt.Rows(0)("MonedaP")), decimalesPagos)
                        _TotalImpPagado = getRedondeo(Convert.ToDouble(_TotalImpPagado), decimalesPagos)

                        Dim _MontoPago As Decimal = Convert.ToDouble(dt.Rows(0)("Monto").ToString())

                        If (_TotalImpPagado > _MontoPago) Then
                            getTotalDecimales(dt.Rows(0)("MonedaP"), decimalesPagos)
                            msg = "{ success:false, msg1:'1',msg:'La suma de los valores registrados en el campo ImpPagado no debe ser mayor al Monto del Pago.<br><br><b>Pago</b><br>-Monto: " + TextoMensaje(dt.Rows(0)("Monto")) + " " + TextoMensaje(dt.Rows(0)("MonedaP")) + "<br><br><b>Documento Relacionado</b><br>-Suma Total ImpPagado: " + FormatNumber(_TotalImpPagado, decimalesPagos) + " " + TextoMensaje(dt.Rows(0)("MonedaP")) + " '}"
                        Else

                            ' A False result means the save failed. The error text is read from
                            ' DataAccess._daError, with quotes and line breaks removed, and
                            ' logged.
                            If Not DataAccess.updEditPago(xmlJsonPago) Then
                                msg = "{ success:false, msg1:'0',msg:'No se pudo Actualizar el pago, favor de validar, Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"

                                log.Clase = "DataAccess"
                                log.MetodoFuncion = "updEditPago"
                                log.Error = DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "")
                                log.LogTxt()

                            Else
                                msg = "{ success:true, msg1:'0',msg:'Pago Modificado Correctamente.'}"
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Malformed JSON, non-numeric amounts and missing tables all end in this generic
                ' reply; the exception detail goes only to the log.
                msg = "{ success:false, msg1:'1',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"

                log.Clase = "remote"
                log.MetodoFuncion = "updEditPago"
                log.Error = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace(Chr(34), "")
                log.LogTxt()
            End Try
        Else
            msg = "{ success:false, msg1:'-1',msg:'La Session de Usuario ha finalizado por falta de actividad'}"
        End If

        ' The body uses unquoted keys and single-quoted strings, so it is not strict JSON.
        ' Response.End stops any further page output.
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub

    Private Function TextoMensaje(ByVal valor As Object) As String
        ' Values are HTML-encoded and then escaped for a JavaScript string, so they can sit inside
        ' the single-quoted msg text. Nothing or DBNull becomes an empty string.
        Return HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(Convert.ToString(valor)))
    End Function


End Class
