Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Text
Imports System.IO
Imports SerializacionCfdi33.Comprobante33
Imports CfdiDetecno
Imports System.Globalization
Imports System.Threading
Imports System.Net.Mail
Imports encrypt
Imports Jayrock.Json
Imports Ionic.Zip
Partial Public Class remote
    Inherits System.Web.UI.Page
#Region "Funcioones Rechazo de comprobnates CFD saliente"

    ''' <summary>
    ''' Returns one page of rejected receipts as JSON for a grid, filtered by issuer RFC, receiver
    ''' RFC, date range and status, and sorted by the sort and dir parameters. Paging is done here:
    ''' getRechazo returns all matching rows, and only rows start through start+limit-1 are written.
    ''' If getRechazo fails, nothing is written and the page continues normally.
    ''' </summary>
    Public Sub loadRechazo()
        Dim inicio As String = Request.Params("start").Trim
        Dim tamaño As String = Request.Params("limit").Trim
        Dim campoOrden As String = Request.Params("sort").Trim
        Dim ordenDir As String = Request.Params("dir").Trim
        ' Slashes are removed from both dates before they are passed to getRechazo.
        Dim fecha1 As String = Request.Params("fecha1").Trim().Replace("/", "")
        Dim fecha2 As String = Request.Params("fecha2").Trim().Replace("/", "")
        Dim rfcE As String = Request.Params("rfcE").ToUpper().Trim()
        Dim rfcR As String = Request.Params("rfcR").ToUpper().Trim()
        Dim estatus As String = Request.Params("estatus").ToUpper().Trim()
        Dim facturaId As String = String.Empty
        ' facturaId is optional, so it is read only when the parameter exists. The other
        ' parameters are required, and a missing one throws.
        If Not Request.Params("facturaId") Is Nothing Then
            facturaId = Request.Params("facturaId").Trim()
        End If
        Dim dt As New DataTable
        Dim sw As New StringWriter()
        Dim writer As New JsonTextWriter(sw)
        If DataAccess.getRechazo(rfcE, rfcR, fecha1, fecha2, campoOrden, ordenDir, estatus, dt) Then
            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    ' totalCount is the full number of matching rows, not the page size, so the
                    ' grid can tell how many pages exist.
                    .WriteString(dt.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()
                    If dt.Rows.Count > 0 Then
                        Dim fin As Integer = CInt(inicio) + CInt(tamaño)
                        Dim totalRegistros As Integer = dt.Rows.Count
                        ' The last page is shortened to the rows that exist. With 23 rows, start
                        ' 20 and limit 10, fin is 30 and tamaño becomes 10 - 7 = 3, so rows 20 to
                        ' 22 are written.
                        If (fin > totalRegistros) Then
                            tamaño -= (fin - totalRegistros)
                        End If
                        Dim fechaTmp As String = String.Empty
                        Dim fecha3 As String = String.Empty
                        Dim i As Integer
                        For i = CInt(inicio) To CInt(inicio) + CInt(tamaño) - 1
                            ' FECHAR is read as eight digits (year, month and day) and written as
                            ' yyyy/MM/dd. A shorter value makes Substring throw.
                            fecha2 = dt.Rows(i).Item("FECHAR").ToString().Trim()
                            fecha2 = fecha2.Substring(0, 4) + "/" + fecha2.Substring(4, 2) + "/" + fecha2.Substring(6, 2)
                            .WriteStartObject()
                            .WriteMember("ID")
                            ' ID is written as a JSON number, while the other fields are strings.
                            .WriteNumber(dt.Rows(i).Item("ID").ToString().Trim())
                            .WriteMember("SERIE")
                            .WriteString(dt.Rows(i).Item("SERIE").ToString().Trim())
                            .WriteMember("FOLIO")
                            .WriteString(dt.Rows(i).Item("FOLIO").ToString().Trim())
                            .WriteMember("UUID")
                            .WriteString(dt.Rows(i).Item("UUID").ToString().Trim())
                            .WriteMember("RFC")
                            .WriteString(dt.Rows(i).Item("RFCE").ToString().Trim())
                            .WriteMember("NOMBRE")
                            .WriteString(dt.Rows(i).Item("NOMBREE").ToString().Trim())
                            .WriteMember("RFC2")
                            .WriteString(dt.Rows(i).Item("RFCR").ToString().Trim())
                            .WriteMember("NOMBRE2")
                            .WriteString(dt.Rows(i).Item("NOMBRER").ToString().Trim())
                            .WriteMember("FECHA2")
                            .WriteString(fecha2)
                            .WriteMember("ARCHIVO")
                            .WriteString(dt.Rows(i).Item("ARCHIVO").ToString().Trim())
                            .WriteMember("MOTIVORECHAZO")
                            ' Line feeds and "<br>" tags become spaces, so the reason shows on one
                            ' grid line.
                            .WriteString(dt.Rows(i).Item("MOTIVORECHAZO").ToString().Trim().Replace(Chr(10), " ").Replace("<br>", " "))
                            .WriteEndObject()
                        Next
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Response.End()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Reads a multipart upload body by hand, validates the receipt XML it contains with
    ''' ValidarCFD, mails the outcome and answers with JSON that is also kept in the session under
    ''' "validacion". The file name and the XML are found by searching the raw text for fixed
    ''' markers. The body must therefore carry a filename field, a Content-Type header and an XML
    ''' whose last element closes with "Comprobante&gt;".
    ''' </summary>
    Public Sub uploadMultipleFiles()
        Dim fileBytes As Byte() = Request.BinaryRead(Request.TotalBytes)
        Dim xmlFileContent As String = String.Empty
        Dim xmlFileName As String = String.Empty
        Dim result As String = String.Empty
        Dim resultMsg As String = String.Empty
        Dim result_correo As Boolean = False
        ' The whole body is buffered in memory and read as text through a StreamReader with its
        ' default encoding.
        Dim s As Stream = New MemoryStream(fileBytes)
        Dim sr As New StreamReader(s)
        Dim ValidarCFD As New ValidarCFD()
        Dim log As New LogError
        Dim usuario = Session.Item("usuario")
        If Not String.IsNullOrEmpty(usuario) Then
            s.Seek(0, SeekOrigin.Begin)
            xmlFileContent = sr.ReadToEnd
            ' The name starts 10 characters after "filename", skipping the text filename=" itself,
            ' and ends 3 characters before "Content-Type", dropping the closing quote and the line
            ' break.
            xmlFileName = xmlFileContent.Substring(xmlFileContent.IndexOf("filename") + 10, xmlFileContent.IndexOf("Content-Type") - 3 - (xmlFileContent.IndexOf("filename") + 10))
            ' When a browser sends a full Windows path, only the part after the last backslash is
            ' kept.
            xmlFileName = xmlFileName.Substring(xmlFileName.LastIndexOf("\") + 1, xmlFileName.Length - (xmlFileName.LastIndexOf("\") + 1))
            ' The XML is the text after the 38-character header "Content-Type:
            ' application/octet-stream", up to the last ">", trimmed.
            xmlFileContent = xmlFileContent.Substring(xmlFileContent.IndexOf("Content-Type: application/octet-stream") + 38, xmlFileContent.LastIndexOf(">") + 1 - (xmlFileContent.IndexOf("Content-Type: application/octet-stream") + 38)).Trim()
            ' Cutting 12 characters after the last "Comprobante>" drops anything that follows the
            ' closing root tag, such as the trailing multipart boundary.
            xmlFileContent = xmlFileContent.Substring(0, xmlFileContent.LastIndexOf("Comprobante>") + 12)
            If xmlFileContent.Trim.Length > 0 Then
                If ValidarCFD.validarXML(xmlFileContent, xmlFileName) = True Then
                    result = "{""success"":true, msg:'Comprobante Valido'}"
                    resultMsg = "Comprobante Valido"
                Else
                    ' Double and single quotes are removed because the validation text is embedded
                    ' in a JSON literal and in a message quoted with apostrophes.
                    ValidarCFD._resultado = ValidarCFD._resultado.Replace("""", "").Replace("'", "")
                    result = "{""success"":false,""error"":""" & ValidarCFD._resultado & """}"
                    resultMsg = "Comprobante Invalido <br><br>" & ValidarCFD._resultado.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace("""", "")
                    log.Clase = "remote"
                    log.MetodoFuncion = "ValidarCFD"
                    log.Error = ValidarCFD._resultado.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace("""", "")
                    log.LogTxt()
                End If
                ' The mail is sent for valid and invalid receipts alike, carrying the same cleaned
                ' message shown to the user.
                result_correo = ValidarCFD.enviaCorreo(resultMsg.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace("""", ""))
            Else
                result = "{ success:false, msg:'Documento vacio'}"
            End If
        Else
            result = "{ success:false, msg:'Sesion de usuario Expirada'}"
        End If
        ' The reply is kept in the session so it can still be read after this request ends.
        Session.Add("validacion", result)
        Response.ContentType = "text/html"
        Response.Write(result)
        Response.End()
    End Sub
    ''' <summary>
    ''' Joins param1 and param2 with "|" and returns the pair encrypted inside a JSON msg field.
    ''' </summary>
    Public Sub encriptarParams()

        Dim param1 As String
        Dim param2 As String

        Dim cadena As String = String.Empty
        Dim cadenaEncrypt As String = String.Empty
        Dim result As String = String.Empty
        param1 = Request.Params("param1").Trim()
        param2 = Request.Params("param2").Trim()
        cadena = param1 & "|" & param2
        cadenaEncrypt = encryption.Encrypt(cadena, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)
        ' Every "+" is replaced with "-" so the value survives in a query string, where "+" is
        ' read as a space.
        cadenaEncrypt = cadenaEncrypt.Replace("+", "-")
        result = "{ success:true, msg:'" & cadenaEncrypt & "'}"
        Response.ContentType = "text/html"
        Response.Write(result)
        Response.End()
    End Sub

#Region "Pagos"
    ''' <summary>
    ''' Lists the banks registered for the signed-in user's RFC as pairs of id and "RFC-NOMBRE" for
    ''' a combo box. Nothing is written when loadBancos fails.
    ''' </summary>
    Public Sub loadBancosPagos()
        Dim dt As New DataTable
        Dim sw As New StringWriter()
        If DataAccess.loadBancos(dt, Session("usrRfc"), "LoadBancoPagos") Then
            Dim writer As New JsonTextWriter(sw)
            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()
                    If dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            .WriteStartObject()
                            .WriteMember("Id")
                            .WriteString(row("BANCOID").ToString().Trim)
                            .WriteMember("descripcion")
                            .WriteString(row("RFC").ToString().Trim + "-" + row("NOMBRE").ToString().Trim)
                            .WriteEndObject()
                        Next
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Response.End()
        End If
    End Sub
#Region "Diccionario PDF"
    ''' <summary>
    ''' Drops every PDF held in Data.PDFPagosPorUsuario for the signed-in user, for all payment keys
    ''' at once. It answers success even when nothing was held.
    ''' </summary>
    Public Sub limpiarDiccionarioPDF()
        Dim result As String = String.Empty
        Dim UsuarioId As String = Session.Item("usrId").ToString
        If Data.PDFPagosPorUsuario.ContainsKey(UsuarioId) Then
            Data.PDFPagosPorUsuario.Remove(UsuarioId)
        End If
        result = "{ success:true, msg:'Correcto'}"
        Response.ContentType = "text/html"
        Response.Write(result)
        Response.End()
    End Sub
    ''' <summary>
    ''' Keeps an uploaded payment PDF in memory, under the user id and the payment's LlavePago,
    ''' until a confirm method stores it. A PDF already held under the same key is replaced, while
    ''' the user's PDFs under other keys are kept.
    ''' </summary>
    Public Sub loadFilePagos()
        Dim result As String = String.Empty
        Try
            Dim estado As String = Request.Params("boolPagoCargaPDF").Trim
            ' When boolPagoCargaPDF is not "true", nothing is stored, yet the reply still reports
            ' success.
            If estado.Equals("true") Then
                Dim LlavePago As String = Request.Params("LlavePago").Trim
                Dim UsuarioId As String = Session.Item("usrId").ToString
                Dim hpf As HttpPostedFile = Request.Files(0)
                ' The buffer is sized to the posted file's declared length, and only the first
                ' file of the request is read.
                Dim pdfbyte(hpf.ContentLength - 1) As Byte
                hpf.InputStream.Read(pdfbyte, 0, hpf.ContentLength)
                If Data.PDFPagosPorUsuario.ContainsKey(UsuarioId) Then
                    Dim DiccionarioPDFPagos As System.Collections.Generic.Dictionary(Of String, Byte()) = Data.PDFPagosPorUsuario(UsuarioId)
                    If DiccionarioPDFPagos.ContainsKey(LlavePago) Then
                        DiccionarioPDFPagos.Remove(LlavePago)
                    End If
                    DiccionarioPDFPagos.Add(LlavePago, pdfbyte)
                    ' The same dictionary object is removed and added back, so the only net change
                    ' is the replaced entry for LlavePago.
                    Data.PDFPagosPorUsuario.Remove(UsuarioId)
                    Data.PDFPagosPorUsuario.Add(UsuarioId, DiccionarioPDFPagos)
                Else
                    Dim DiccionarioPDFPagos As New System.Collections.Generic.Dictionary(Of String, Byte())
                    DiccionarioPDFPagos.Add(LlavePago, pdfbyte)
                    Data.PDFPagosPorUsuario.Add(UsuarioId, DiccionarioPDFPagos)
                End If
            End If
            result = "{ success:true, msg1:'0',msg:'Registro Cargado Correctamente'}"
        Catch ex As Exception
            ' Errors also answer success:true, so msg1 '1' is what tells the client the upload
            ' failed.
            result = "{ success:true, msg1:'1',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
            log.Clase = "remote"
            log.MetodoFuncion = "loadFilePagos"
            log.Error = ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace("""", "")
            log.LogTxt()
        End Try
        Response.ContentType = "text/html"
        Response.Write(result)
        Response.End()
    End Sub
    ''' <summary>
    ''' Forgets the held PDF of one payment and keeps the user's other payment PDFs. It answers
    ''' success whether or not a PDF was held.
    ''' </summary>
    Public Sub EliminaDetPagoPDF()
        Dim result As String = String.Empty
        Dim UsuarioId As String = Session.Item("usrId").ToString
        Dim LlavePago As String = Request.Params("LlavePago").Trim
        If Data.PDFPagosPorUsuario.ContainsKey(UsuarioId) Then
            Dim DiccionarioPDFPagos As System.Collections.Generic.Dictionary(Of String, Byte()) = Data.PDFPagosPorUsuario(UsuarioId)
            If DiccionarioPDFPagos.ContainsKey(LlavePago) Then
                DiccionarioPDFPagos.Remove(LlavePago)
            End If
            Data.PDFPagosPorUsuario.Remove(UsuarioId)
            Data.PDFPagosPorUsuario.Add(UsuarioId, DiccionarioPDFPagos)
        End If
        result = "{ success:true, msg:'Correcto'}"
        Response.ContentType = "text/html"
        Response.Write(result)
        Response.End()
    End Sub
#End Region
    ''' <summary>
    ''' Validates one payment against the invoices it will pay; if every check passes, it keeps the
    ''' payment's PDF and builds the grid through FillAsignarParcialidad_FacturasAPago. The checks
    ''' run in order: first each invoice's amount against its balance, then the sum of all amounts,
    ''' converted into the payment currency, against the payment amount. Every reply carries
    ''' success:true, and msg1 gives the outcome: '0' accepted, '1' rejected or failed, '-1' session
    ''' expired.
    ''' </summary>
    Public Sub aplicarFacturasAPago()
        Dim result As String = String.Empty
        Dim strFacturas As String
        Dim auxFacturas As List(Of Facturas)
        Dim posInicio As Integer
        Dim last As Integer
        Dim jsonPago As String
        Dim jsonFacturas As String
        Dim stream1 As MemoryStream
        Dim mypago As List(Of Pagos)
        Dim serializer1, serializer2 As System.Runtime.Serialization.Json.DataContractJsonSerializer
        Dim decimalesFacturas, decimalesPago As Integer
        Dim montoPago As Decimal
        Dim tipoCambio As String
        Dim montoPagoFactura As Decimal
        Dim UsuarioId As String
        Dim estado As String
        Dim LlavePago As String
        If Not String.IsNullOrEmpty(Session("usuario")) Then
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-MX")
            Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
            Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
            Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
            Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
            Try
                LlavePago = Request.Params("LlavePago").Trim
                strFacturas = Request.Params("facturaId").Trim
                strFacturas = strFacturas.TrimEnd("&")

                jsonPago = Request.Params("json").Trim
                ' The form's control prefixes are stripped and fechaPago is renamed fecha, so the
                ' names match the Pagos members. The placeholder "Seleccionar..." becomes empty,
                ' and LlavePago is inserted before each closing brace.
                jsonPago = jsonPago.Replace("txtPago", "").Replace("cmbPago", "").Replace("fechaPago", "fecha").Replace("Seleccionar...", "").Replace("}", ", ""LlavePago"":""" & LlavePago & """}")
                jsonPago = "[" + jsonPago + "]"
                mypago = New List(Of Pagos)

                stream1 = New MemoryStream(System.Text.Encoding.Unicode.GetBytes(jsonPago))
                serializer1 = New System.Runtime.Serialization.Json.DataContractJsonSerializer(mypago.GetType())
                mypago = CType(serializer1.ReadObject(stream1), List(Of Pagos))
                stream1.Close()
                stream1.Dispose()

                posInicio = strFacturas.IndexOf("{")
                last = strFacturas.LastIndexOf("}")
                ' As in the confirm methods, with the opening brace at index 0 this keeps the text
                ' between the outermost braces, and removing the "detalles" key leaves the body of
                ' the invoice array.
                strFacturas = strFacturas.Substring(posInicio + 1, last - 1)
                strFacturas = strFacturas.Replace("""detalles"":", "")
                strFacturas = "[" & strFacturas & "]"
                auxFacturas = New List(Of Facturas)
                Dim stream2 As New System.IO.MemoryStream(System.Text.Encoding.Unicode.GetBytes(strFacturas))
                serializer2 = New System.Runtime.Serialization.Json.DataContractJsonSerializer(auxFacturas.GetType())
                auxFacturas = CType(serializer2.ReadObject(stream2), List(Of Facturas))
                stream2.Close()
                stream2.Dispose()
                'Se verifica que el monto a aplicar no debe ser mayor al saldo
                decimalesFacturas = 0
                For i As Integer = 0 To auxFacturas.Count - 1
                    ' This first check compares amount and balance in the invoice's own currency,
                    ' and the first invoice over its balance stops the loop.
                    If Convert.ToDouble(auxFacturas(i).APLICAMONTO) > Convert.ToDouble(auxFacturas(i).SALDO) Then
                        getTotalDecimales(auxFacturas(i).MONEDADR, decimalesFacturas)
                        result = "{ success:true, msg1:'1',msg:'Factura ID <b>" & HttpUtility.HtmlEncode(auxFacturas(i).ID) & "</b>:<br>" & "El monto a aplicar (<b>" & FormatNumber(Convert.ToDouble(auxFacturas(i).APLICAMONTO), decimalesFacturas) & " " & HttpUtility.HtmlEncode(auxFacturas(i).MONEDADR) & "</b>) no debe ser mayor al saldo<br>de la factura : (<b>" & HttpUtility.HtmlEncode(auxFacturas(i).SALDO) & " " & HttpUtility.HtmlEncode(auxFacturas(i).MONEDADR) & "</b>)'}"
                        Exit For
                    End If
                Next
                'Si paso la validacion anterior 
                If String.IsNullOrEmpty(result) Then
                    Dim TotalaPagar As Decimal = 0
                    Dim MontoFactura As Decimal = 0
                    Dim SumaMontosPagar As Decimal = 0
                    Dim strTipoCambio As String = String.Empty
                    For i As Integer = 0 To auxFacturas.Count - 1
                        ' "MN" is normalized to "MXN" before the comparison with the payment
                        ' currency, and the grid receives the normalized value.
                        If auxFacturas(i).MONEDADR = "MN" Then
                            auxFacturas(i).MONEDADR = "MXN"
                        End If
                        ' An invoice in another currency is converted into the payment's currency
                        ' with convertirMontoFinal("Facturas"), which divides, so 1750 MXN at a
                        ' rate of 17.5 gives 100 USD. For an MXN invoice the payment's rate is
                        ' used and TIPOCAMBIODR is set to 1; otherwise the invoice's own
                        ' TIPOCAMBIODR is used.
                        If mypago(0).moneda <> auxFacturas(i).MONEDADR Then
                            If auxFacturas(i).MONEDADR = "MXN" Then
                                auxFacturas(i).TIPOCAMBIODR = 1
                                strTipoCambio = mypago(0).tipoCambio
                            Else
                                strTipoCambio = auxFacturas(i).TIPOCAMBIODR
                            End If

                            If Not String.IsNullOrEmpty(strTipoCambio.ToString) Then
                                MontoFactura = Monedas.convertirMontoFinal("Facturas", auxFacturas(i).APLICAMONTO, strTipoCambio)
                            Else
                                result = "{ success:true, msg1:'1',msg:'No se registro Tipo de Cambio DR de la Factura con ID (<b>" & HttpUtility.HtmlEncode(auxFacturas(i).ID) & "</b>), Este dato es requerido cuando la moneda del documento relacionado es distinta de la moneda de pago '}"
                                Exit For
                            End If
                        Else
                            MontoFactura = auxFacturas(i).APLICAMONTO
                        End If
                        SumaMontosPagar += MontoFactura
                    Next
                    If String.IsNullOrEmpty(result) Then
                        'hacer una validacion para saber si el monto a aplicar de TODAS las facturas en sumatoria NO sea mayor al monto pagado
                        getTotalDecimales(mypago(0).moneda, decimalesFacturas)
                        SumaMontosPagar = getRedondeo(SumaMontosPagar, decimalesFacturas)
                        montoPago = mypago(0).monto
                        ' A sum equal to the payment amount passes.
                        If SumaMontosPagar > montoPago Then
                            result = "{ success:true, msg1:'1',msg:'" & "El monto a aplicar (<b>" & FormatNumber(SumaMontosPagar, decimalesFacturas) & " " & HttpUtility.HtmlEncode(mypago(0).moneda) & "</b>) no debe ser mayor al monto del pago cargado (<b>" & HttpUtility.HtmlEncode(mypago(0).monto.ToString) & " " & HttpUtility.HtmlEncode(mypago(0).moneda) & "</b>) " & "'}"
                        Else
                            estado = Request.Params("boolPagoCargaPDF").Trim
                            UsuarioId = Session.Item("usrId").ToString
                            ' A newly uploaded PDF replaces every PDF held for the user.
                            ' Otherwise, if a PDF is already held under this LlavePago, the user's
                            ' entry is cut down to that one. In both of those branches the user is
                            ' left holding only this payment's PDF, which
                            ' ConfirmaAplicarFacturasAPago later looks up; when neither applies,
                            ' the entry is left as it was.
                            If estado.Equals("true") Then
                                Dim hpf As HttpPostedFile = Request.Files(0)
                                Dim pdfbyte(hpf.ContentLength - 1) As Byte
                                hpf.InputStream.Read(pdfbyte, 0, hpf.ContentLength)
                                If Data.PDFPagosPorUsuario.ContainsKey(UsuarioId) Then
                                    Data.PDFPagosPorUsuario.Remove(UsuarioId)
                                    Dim DiccionarioPDFPagos As New System.Collections.Generic.Dictionary(Of String, Byte())
                                    DiccionarioPDFPagos.Add(LlavePago, pdfbyte)
                                    Data.PDFPagosPorUsuario.Add(UsuarioId, DiccionarioPDFPagos)
                                Else
                                    Dim DiccionarioPDFPagos As New System.Collections.Generic.Dictionary(Of String, Byte())
                                    DiccionarioPDFPagos.Add(LlavePago, pdfbyte)
                                    Data.PDFPagosPorUsuario.Add(UsuarioId, DiccionarioPDFPagos)
                                End If
                            Else
                                If Data.PDFPagosPorUsuario.ContainsKey(UsuarioId) Then
                                    Dim DiccionarioPDFPagos As System.Collections.Generic.Dictionary(Of String, Byte()) = Data.PDFPagosPorUsuario(UsuarioId)
                                    If DiccionarioPDFPagos.ContainsKey(LlavePago) Then
                                        Dim pdfbytes() As Byte
                                        pdfbytes = DiccionarioPDFPagos(LlavePago)
                                        Dim diccionarioPDF As New System.Collections.Generic.Dictionary(Of String, Byte())
                                        diccionarioPDF.Add(LlavePago, pdfbytes)
                                        Data.PDFPagosPorUsuario.Remove(UsuarioId)
                                        Data.PDFPagosPorUsuario.Add(UsuarioId, diccionarioPDF)
                                    End If
                                End If
                            End If

                            ' Each grid row gets "Pendiente" as its file name.
                            FillAsignarParcialidad_FacturasAPago(mypago(0), auxFacturas, "Pendiente")
                            result = "{ success:true, msg1:'0',msg:'Pago Cargado Correctamente.'}"
                        End If
                    End If
                End If
            Catch ex As Exception
                result = "{ success:true, msg1:'1',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"
                log.Clase = "remote"
                log.MetodoFuncion = "aplicarFacturasAPago"
                log.Error = ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace("""", "")
                log.LogTxt()
            End Try
        Else
            result = "{ success:true, msg1:'-1',msg:'La Session de Usuario ha finalizado por falta de actividad'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(result)
        Response.End()
    End Sub
#End Region

End Class
