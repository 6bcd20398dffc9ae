Imports System.Configuration
Imports System.Xml
Imports Ionic.Zip
Imports System.Globalization
Imports SpreadsheetGear
Imports System.Xml.Serialization
Imports System.Text
Imports System.Security.Cryptography

Imports Jayrock.Json
Imports Jayrock.Json.Conversion

Partial Public Class remote
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the status catalog as JSON, leaving estatusId 7 out of both the count and the list.
    ''' Nothing is written when the query fails.
    ''' </summary>
    Sub loadEstatus()
        Dim dt As New DataTable
        Dim salida As New IO.StringWriter

        If DataAccess.loadEstatus(dt) Then
            Using writer As New JsonTextWriter(salida)
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    ' dt.Select applies the same exclusion as the loop below, so totalCount
                    ' matches the objects written.
                    .WriteString(dt.Select("estatusId <> '7'").Length.ToString())
                    .WriteMember("data")
                    .WriteStartArray()

                    If dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            If Not String.Equals(row.Item("estatusId").ToString.Trim, "7") Then
                                .WriteStartObject()

                                .WriteMember("estatusId")
                                .WriteString(row.Item("estatusId").ToString.Trim)

                                .WriteMember("descripcion")
                                .WriteString(row.Item("descripcion").ToString.Trim)

                                .WriteEndObject()
                            End If

                        Next
                    End If

                    .WriteEndArray()

                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "text/html"
            Response.Write(salida.ToString)
            Response.End()
        End If
    End Sub
    ''' <summary>
    ''' Lists the payments of invoice facId for a paged grid. All five request values go to
    ''' DataAccess.loadPagos, and totalCount is the number of rows it returned. data holds rows
    ''' iniPag to iniPag+numPag-1, clamped to the table length.
    ''' </summary>
    Sub loadPagos()
        Dim iniPag As String = Me.Request.Params("start").Trim
        Dim numPag As String = Me.Request.Params("limit").Trim
        Dim campo As String = Me.Request.Params("sort").Trim
        Dim dire As String = Me.Request.Params("dir").Trim
        Dim facId As String = Me.Request.Params("facId").Trim
        Dim dt As New DataTable

        Dim salida As New IO.StringWriter
        Dim writer As New JsonTextWriter(salida)

        If DataAccess.loadPagos(iniPag, numPag, campo, dire, facId, dt) Then
            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()

                    If dt.Rows.Count > 0 Then
                        Dim fp As String = String.Empty
                        Dim numReg As Integer = CInt(iniPag) + CInt(numPag)
                        Dim totReg As Integer = dt.Rows.Count
                        ' numPag is text, so the subtraction converts it and stores the shortened
                        ' page size back for the loop bound. With iniPag 40, numPag 20 and 45
                        ' rows, it becomes 5.
                        If numReg > totReg Then
                            numPag -= (numReg - totReg)
                        End If
                        For ind As Integer = CInt(iniPag) To CInt(iniPag) + CInt(numPag) - 1
                            fp = dt.Rows.Item(ind).Item("FECHAPAGO").ToString.Trim
                            ' FECHAPAGO must be yyyyMMdd text; it is sent as yyyy/MM/dd.
                            fp = fp.Substring(0, 4) & "/" & fp.Substring(4, 2) & "/" & fp.Substring(6, 2)
                            .WriteStartObject()
                            .WriteMember("PAGOID")
                            .WriteNumber(dt.Rows.Item(ind).Item("PAGOID").ToString.Trim)
                            .WriteMember("FACTURAID")
                            .WriteString(dt.Rows.Item(ind).Item("FACTURAID").ToString.Trim)
                            .WriteMember("BANCO")
                            .WriteString(dt.Rows.Item(ind).Item("BANCO").ToString.Trim)
                            .WriteMember("BANCOID")
                            .WriteString(dt.Rows.Item(ind).Item("BANCOID").ToString.Trim)
                            .WriteMember("NOOPERACION")
                            .WriteString(dt.Rows.Item(ind).Item("NOOPERACION").ToString.Trim)
                            .WriteMember("IMPORTE")
                            .WriteString(dt.Rows.Item(ind).Item("IMPORTE").ToString.Trim)
                            .WriteMember("ESTATUSPAGO")
                            .WriteString(dt.Rows.Item(ind).Item("ESTATUSPAGO").ToString.Trim)
                            .WriteMember("ESTATUSPAGOID")
                            .WriteString(dt.Rows.Item(ind).Item("ESTATUSPAGOID").ToString.Trim)
                            .WriteMember("FECHAPAGO")
                            .WriteString(fp)
                            .WriteMember("METODOPAGO")
                            .WriteString(dt.Rows.Item(ind).Item("METODOPAGO").ToString.Trim)
                            .WriteMember("MONEDA")
                            .WriteString(dt.Rows.Item(ind).Item("MONEDA").ToString.Trim)
                            .WriteMember("TIPOCAMBIO")
                            .WriteString(dt.Rows.Item(ind).Item("TIPOCAMBIO").ToString.Trim)
                            .WriteMember("COMENTARIO")
                            .WriteString(dt.Rows.Item(ind).Item("COMENTARIO").ToString.Trim)
                            .WriteMember("DOCID")
                            .WriteString(dt.Rows.Item(ind).Item("DOCID").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()

                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "text/html"
            Response.Write(salida.ToString)
            Response.End()
        End If
    End Sub
    ''' <summary>
    ''' Generates a payment CFDI for pagoId, writes it to the spool folder and only then updates the
    ''' payment status. The stages run in order: settings check, loading the payment data set,
    ''' mapping through GeneraCFDI, XML serialization, XSD validation, spool file, and
    ''' DataAccess.updEstatusPago. A failing stage puts its text in result, which is logged through
    ''' escribirLog and blocks the database update.
    ''' </summary>
    Sub updEstatusPago()
        Dim result As String = String.Empty
        ' Response.End stops the request inside this block, so nothing below runs when the
        ' extra-field settings are invalid.
        If Not ValidainfoDatosExtra(result) Then
            result = "{ success:false, msg:'No se pudo actualizar el pago.<br>Descripción:<br>" & System.Web.HttpUtility.JavaScriptStringEncode(result) & "' }"
            Response.ContentType = "text/html"
            Response.Write(result)
            Response.End()
        End If

        Dim facturaId, pagoId, motivo As String
        facturaId = Me.Request.Params("facturaId").Trim()
        pagoId = Me.Request.Params("pagoId").Trim()
        motivo = Me.Request.Params("motivo").Trim()

        Dim facturas As String = String.Empty
        Dim relaciones As String = String.Empty
        Dim arrSaldos As String() = Nothing
        Try
            Dim comprobante As New SerializacionCfdi33.Comprobante33.Comprobante

            Dim pathSpoolPagos As String = ConfigurationManager.AppSettings("pathSpoolPagos").Trim
            Dim folio, nombreEmisor, nombreReceptor, rfcReceptor, UUIDRel As String
            folio = Me.Request.Params("folio").Trim
            nombreEmisor = Me.Request.Params("nombreEmisor").Trim
            nombreReceptor = Me.Request.Params("nombreReceptor").Trim
            rfcReceptor = Me.Request.Params("rfcReceptor").Trim
            UUIDRel = Me.Request.Params("UUIDRel").Trim
            Dim GCFDI As New GeneraCFDI
            Dim ds As New System.Data.DataSet
            Dim dtPago As DataTable = New DataTable
            ' The last table of the set acts as a header: column i of its first row holds the name
            ' for table i. For example, if that row starts with FACTURASaPAGO, Tables(0) is
            ' renamed FACTURASaPAGO.
            If DataAccess.getPago(facturaId, pagoId, ds) Then
                For i As Integer = 0 To ds.Tables(ds.Tables.Count - 1).Columns.Count - 1
                    ds.Tables(i).TableName = ds.Tables(ds.Tables.Count - 1).Rows(0)(i).ToString
                Next
            End If
            ' If getPago failed, ds has no tables and Tables(0) throws; the Catch turns this into
            ' an -Exc: message.
            If ds.Tables(0).TableName.Equals("FACTURASaPAGO") Then
                ' FACTURASaPAGO rows give their first column, comma-joined, as relaciones.
                ' PAGOSaFACTURA rows give their second column as facturas. At most one of the two
                ' is filled, and it decides which updEstatusPago call runs later.
                Dim plist As String() = New String(ds.Tables(0).Rows.Count - 1) {}
                For p = 0 To ds.Tables(0).Rows.Count - 1
                    plist(p) = ds.Tables(0).Rows(p)(0).ToString.Trim
                Next
                relaciones = String.Join(",", plist)
            Else
                If ds.Tables(0).TableName.Equals("PAGOSaFACTURA") Then
                    Dim flist As String() = New String(ds.Tables(0).Rows.Count - 1) {}
                    For f = 0 To ds.Tables(0).Rows.Count - 1
                        flist(f) = ds.Tables(0).Rows(f)(1).ToString.Trim
                    Next
                    facturas = String.Join(",", flist)
                End If
            End If
            ' When any row has CFDVERSION 3.2, only rows whose third column is not "3.2" are
            ' copied into a clone for GCFDI. Otherwise the whole table is used.
            If ds.Tables(0).Select("CFDVERSION=3.2").Length > 0 Then
                dtPago = ds.Tables(0).Clone

                For Each row As DataRow In ds.Tables(0).Rows
                    If Not row.ItemArray(2).ToString.Equals("3.2") Then
                        dtPago.ImportRow(row)
                    End If
                Next
                GCFDI.Pagos = dtPago
            Else
                GCFDI.Pagos = ds.Tables(0)
            End If
            GCFDI.Folio = folio
            GCFDI.NombreEmisor = nombreEmisor
            GCFDI.NombreReceptor = nombreReceptor
            GCFDI.RfcReceptor = rfcReceptor
            GCFDI.UUIDRelacionado = UUIDRel
            ' The first row's FECHAPAGO, yyyyMMdd text, becomes yyyy-MM-ddT12:00:00. It is parsed
            ' with the invariant culture, so the result does not depend on server regional
            ' settings.
            Dim fechaPago As String = ds.Tables(0).Rows(0).Item("FECHAPAGO").ToString.Substring(0, 4) & "-" & ds.Tables(0).Rows(0).Item("FECHAPAGO").ToString.Substring(4, 2) & "-" & ds.Tables(0).Rows(0).Item("FECHAPAGO").ToString.Substring(6, 2) & "T12:00:00"
            GCFDI.PFechaPago = DateTime.ParseExact(fechaPago, "yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            If GCFDI.Mapeo(comprobante, pagoId) Then
                ' ArrSaldos is kept for the final update, where its entries are joined with
                ' commas.
                arrSaldos = CType(GCFDI.ArrSaldos, String())
                Dim ms As New System.IO.MemoryStream()
                Dim swriter As New System.IO.StreamWriter(ms, System.Text.Encoding.UTF8)

                ' Static keeps the sample comprobante and the XmlSerializer built from its type
                ' for later calls on the same remote instance, so the serializer is not rebuilt
                ' each time.
                Static comprobanteTipo As New SerializacionCfdi33.Comprobante33.Comprobante
                Static xmls As New XmlSerializer(comprobanteTipo.GetType)
                xmls.Serialize(swriter, comprobante)
                Dim cptxml As Byte() = ms.ToArray()
                Dim xmlns As String = "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"""
                Dim xmlComprobante As String = String.Empty
                xmlComprobante = System.Text.Encoding.UTF8.GetString(cptxml)
                ' Removes the xsi and xsd namespace declarations that XmlSerializer adds to the
                ' root element.
                xmlComprobante = xmlComprobante.Replace(xmlns, "")
                ' Encoding.UTF8 writes a byte order mark, which GetString decodes as a leading
                ' U+FEFF character. Substring(1) drops it so the text starts at the XML
                ' declaration.
                xmlComprobante = xmlComprobante.Substring(1)
                Dim validXSD As New ValidarXSD
                validXSD.XmlCFDI = xmlComprobante
                If validXSD.validaXsd Then
                    ' The spool file name joins the current timestamp, emitter RFC, receiver RFC
                    ' and folio with underscores. Slashes in the folio are replaced so it stays
                    ' one file name. pathSpoolPagos must end with a separator because the name is
                    ' appended directly.
                    pathSpoolPagos &= DateTime.Now.ToString("yyyy-MM-ddTHH.mm.ss") & "_" & ds.Tables(0).Rows(0).Item("RFCEMISOR").ToString & "_" & ds.Tables(0).Rows(0).Item("RFCRECEPTORDR").ToString & "_" & folio.Replace("/", "_").Replace("\", "_") & ".xml"
                    Dim swArchivo As IO.StreamWriter = New IO.StreamWriter(pathSpoolPagos)
                    swArchivo.WriteLine(xmlComprobante)
                    swArchivo.Flush()
                    swArchivo.Close()
                    swArchivo.Dispose()
                Else
                    ' A validation failure leaves result non-empty, so no spool file is written
                    ' and the status update below is skipped.
                    result = validXSD.Resultado.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "")
                    escribirLog(result, "1")
                End If
            Else
                ' GeneraCFDI reports mapping failures in _strError. Quotes are removed and line
                ' breaks replaced by spaces before logging.
                result = "-CFDI:<br> " & GCFDI._strError.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ")
                escribirLog(result, "1")
            End If
        Catch ex As Exception
            result = "-Exc:<br> " & ex.Message
            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.ToString) Then
                result &= " Descripción: " & ex.InnerException.Message
            End If
            result = result.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ")
            escribirLog(result, "1")
        End Try

        ' An empty result means the XML passed validation and was spooled. With relaciones, the
        ' call receives that list and pagoId; with facturas, it receives facturaId and the invoice
        ' list. If neither was filled, resultado stays False and the failure reply is sent.
        If String.IsNullOrEmpty(result) Then
            Dim resultado As Boolean = False
            If Not String.IsNullOrEmpty(relaciones) Then
                resultado = DataAccess.updEstatusPago(relaciones, pagoId, motivo, String.Join(",", arrSaldos))
            Else
                If Not String.IsNullOrEmpty(facturas) Then
                    resultado = DataAccess.updEstatusPago(facturaId, facturas, motivo, String.Join(",", arrSaldos))
                End If
            End If
            If resultado Then
                result = "{ success:true, msg:'Pago Actualizado Correctamente' }"
            Else
                result = "{ success:false, msg:'No se pudo actualizar el pago' }"
                escribirLog(result, "1")
            End If
        Else
            ' JavaScriptStringEncode escapes quotes and control characters in the gathered error
            ' text so it fits inside the single-quoted msg.
            result = "{ success:false, msg:'No se pudo actualizar el pago.<br>Descripción:<br>" & System.Web.HttpUtility.JavaScriptStringEncode(result) & "' }"
        End If

        Response.ContentType = "text/html"
        Response.Write(result)
        Response.End()
    End Sub
    ''' <summary>
    ''' Returns a payment's emitter and receiver data once RevisaRFC confirms both invoice RFCs are
    ''' in the catalogs. Tables are renamed from the header table as in updEstatusPago, and the
    ''' first table's name selects the reply.
    ''' </summary>
    Sub getPago()
        Dim result As String = String.Empty

        Dim facturaId, pagoId As String
        facturaId = Me.Request.Params("facturaId").Trim()
        pagoId = Me.Request.Params("pagoId").Trim()
        Dim out As New System.Text.StringBuilder
        Dim relaciones As String

        ' RevisaRFC has already built the full reply in result, and Response.End stops the request
        ' here.
        If Not RevisaRFC(facturaId, result) Then
            Response.ContentType = "text/html"
            Response.Write(result)
            Response.End()
        End If

        Dim ds As New System.Data.DataSet
        result = "{ success:true, msg:'Pago Actualizado Correctamente' }"
        ' When getPago fails or returns no tables, an empty table with a default name is added.
        ' This guarantees Tables(0) exists, and the request then ends in the not-found reply.
        If DataAccess.getPago(facturaId, pagoId, ds) AndAlso ds.Tables.Count > 0 Then
            For i As Integer = 0 To ds.Tables(ds.Tables.Count - 1).Columns.Count - 1
                ds.Tables(i).TableName = ds.Tables(ds.Tables.Count - 1).Rows(0)(i).ToString
            Next
        Else
            ds.Tables.Add()
        End If
        ' Both named branches read the RFCs and names from the first row only. FACTURASaPAGO also
        ' returns the first column of every row, comma-joined, as facturas.
        If ds.Tables(0).TableName.Equals("FACTURASaPAGO") Then
            Dim plist As String() = New String(ds.Tables(0).Rows.Count - 1) {}
            For p = 0 To ds.Tables(0).Rows.Count - 1
                plist(p) = ds.Tables(0).Rows(p)(0)
            Next
            relaciones = String.Join(",", plist)
            out.Append("{ success: true, msg:'Relacion', facturas: '" & System.Web.HttpUtility.JavaScriptStringEncode(relaciones) & "',")
            out.Append(" pagoRfcEmisor:'" + System.Web.HttpUtility.JavaScriptStringEncode(ds.Tables(0).Rows(0).Item("RFCEMISOR").ToString) + "', ")
            out.Append(" pagoNombreEmisor:'" + System.Web.HttpUtility.JavaScriptStringEncode(ds.Tables(0).Rows(0).Item("NOMBREEMISOR").ToString) + "', ")
            out.Append(" pagoRfcReceptor:'" + System.Web.HttpUtility.JavaScriptStringEncode(ds.Tables(0).Rows(0).Item("RFCRECEPTORDR").ToString) + "', ")
            out.Append(" pagoNombreReceptor:'" + System.Web.HttpUtility.JavaScriptStringEncode(ds.Tables(0).Rows(0).Item("NOMBRERECEPTORDR").ToString) + "', ")
            out.Append("}")

            Response.ContentType = "text/html"
            Response.Write(out.ToString)
            Response.End()
        Else
            If ds.Tables(0).TableName.Equals("PAGOSaFACTURA") Then
                out.Append("{ success: true, msg:'Correcto', ")
                out.Append(" pagoRfcEmisor:'" + System.Web.HttpUtility.JavaScriptStringEncode(ds.Tables(0).Rows(0).Item("RFCEMISOR").ToString) + "', ")
                out.Append(" pagoNombreEmisor:'" + System.Web.HttpUtility.JavaScriptStringEncode(ds.Tables(0).Rows(0).Item("NOMBREEMISOR").ToString) + "', ")
                out.Append(" pagoRfcReceptor:'" + System.Web.HttpUtility.JavaScriptStringEncode(ds.Tables(0).Rows(0).Item("RFCRECEPTORDR").ToString) + "', ")
                out.Append(" pagoNombreReceptor:'" + System.Web.HttpUtility.JavaScriptStringEncode(ds.Tables(0).Rows(0).Item("NOMBRERECEPTORDR").ToString) + "', ")
                out.Append("}")

                Response.ContentType = "text/html"
                Response.Write(out.ToString)
                Response.End()
            Else
                ' A first table with neither name reaches this reply only when it has no rows.
                If ds.Tables(0).Rows.Count = 0 Then
                    result = "{ success:false,msg:'No se encontraron los datos'}"
                    Response.ContentType = "text/html"
                    Response.Write(result)
                    Response.End()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks each requested document with ValidarCFD.validarWsSat and stores the outcome. param2
    ''' lists ids separated by &amp;. For each id whose XMLDOC is found, the status is saved as
    ''' Vigente or Cancelado through updateEstatusSAT, and an object with id, uuid and the returned
    ''' text is written.
    ''' </summary>
    Sub validaWsSat()
        Dim result As String = String.Empty
        Dim param2 As String = Me.Request.Params("param2")

        ' A missing param2 makes Split throw before any output, and an empty one yields a single
        ' empty id.
        Dim params() As String = param2.Split("&"c)
        Dim dtConsulta As New DataTable
        Dim salida As New IO.StringWriter
        Using writer As New JsonTextWriter(salida)

            With writer
                .WriteStartObject()
                .WriteMember("totalCount")
                ' totalCount is the number of ids sent. It can exceed the objects written, because
                ' ids with no document or a failed query produce none.
                .WriteString(CType(params.Length, String))
                .WriteMember("data")
                .WriteStartArray()

                For i = 0 To params.Length - 1
                    dtConsulta.Clear()
                    If (DataAccess.getConsulta(params(i), dtConsulta)) Then
                        If dtConsulta.Rows.Count > 0 Then
                            Dim xml As String = String.Empty
                            Dim rfcEmisor As String = String.Empty
                            Dim versionCfdi As String = String.Empty
                            Dim rfcReceptor As String = String.Empty
                            Dim total As String = String.Empty
                            Dim uuid As String = String.Empty
                            Dim estatusCode As String = String.Empty
                            xml = dtConsulta.Rows(0).Item("XMLDOC").ToString.Trim
                            ' The values passed to validarWsSat are those left in these locals
                            ' after getValuesXML reads the stored XML.
                            Funciones.getValuesXML(xml, versionCfdi, rfcEmisor, rfcReceptor, total, uuid)

                            ' False is recorded as Cancelado and True as Vigente. In both cases
                            ' the object carries the ValidarCFD._resultado text from this call.
                            If Not ValidarCFD.validarWsSat(versionCfdi, rfcEmisor, rfcReceptor, total, uuid) Then
                                estatusCode = "Cancelado"
                                DataAccess.updateEstatusSAT(params(i), estatusCode)
                                .WriteStartObject()
                                .WriteMember("id")
                                ' WriteNumber receives the raw id text, so each id must be
                                ' numeric.
                                .WriteNumber(params(i))
                                .WriteMember("uuid")
                                .WriteString(uuid)
                                .WriteMember("resultado")
                                .WriteString(ValidarCFD._resultado)
                                .WriteEndObject()
                            Else
                                estatusCode = "Vigente"
                                DataAccess.updateEstatusSAT(params(i), estatusCode)
                                .WriteStartObject()
                                .WriteMember("id")
                                .WriteNumber(params(i))
                                .WriteMember("uuid")
                                .WriteString(uuid)
                                .WriteMember("resultado")
                                .WriteString(ValidarCFD._resultado)
                                .WriteEndObject()
                            End If
                        End If
                    End If
                Next

                .WriteEndArray()

                .WriteEndObject()
            End With
        End Using
        ' The JSON is kept in the session under resultado so loadValidacionWsSat can return it
        ' later.
        Session.Add("resultado", salida.ToString)

        Response.ContentType = "text/html"
        result = salida.ToString
        Response.Write(result)
        Response.End()
    End Sub
    ''' <summary>
    ''' Returns the last validaWsSat result saved in this session. Convert.ToString turns a missing
    ''' entry into an empty string, so an empty body is sent before any validation has run.
    ''' </summary>
    Sub loadValidacionWsSat()
        Dim msg As String = String.Empty
        msg = Convert.ToString(Session.Item("resultado"))

        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub
    ''' <summary>
    ''' Returns the report catalog, id and descripcion, as JSON with no paging, so totalCount equals
    ''' the objects written. Nothing is written when the query fails.
    ''' </summary>
    Sub loadReportes()
        Dim dt As New DataTable
        Dim salida As New IO.StringWriter

        If DataAccess.getReportes(dt) Then
            Using writer As New JsonTextWriter(salida)
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()

                    If dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            .WriteStartObject()

                            .WriteMember("id")
                            .WriteString(row.Item("id").ToString.Trim)

                            .WriteMember("descripcion")
                            .WriteString(row.Item("descripcion").ToString.Trim)

                            .WriteEndObject()

                        Next
                    End If

                    .WriteEndArray()

                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "text/html"
            Response.Write(salida.ToString)
            Response.End()
        End If
    End Sub
End Class
