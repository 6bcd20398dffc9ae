#Region "Imports"

Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json.Linq
Imports encrypt
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports System.Text
Imports OfficeOpenXml
Imports SpreadsheetGear
Imports System.Net.Mail
Imports SpreadsheetGear.Shapes
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Web.Security
Imports System.Web.UI.HtmlControls
Imports System.Xml.Serialization

#End Region

Partial Public Class remote
    Inherits System.Web.UI.Page

#Region "Clientes"

    ''' <summary>
    ''' Looks up one client by the numeric "id" request parameter and writes its first row as a
    ''' single-quoted object literal. Each value passes through JavaScriptStringEncode, so quotes
    ''' and backslashes inside stored text cannot end the literal early. If the DataAccess call
    ''' returns False, nothing is written at all. The caller then gets an empty body rather than a
    ''' success:false reply.
    ''' </summary>
    Public Sub getCliente()
        Dim id As String = Me.Request.Params("id").Trim()
        Dim stResult As String
        Dim json As System.Text.StringBuilder
        Dim dt As New System.Data.DataTable

        stResult = String.Empty
        json = New System.Text.StringBuilder
        ' CInt throws for text that is not a whole number, so a blank or alphabetic id fails here
        ' before any lookup runs.
        If (Me.DataAccess.getCliente(CInt(id), dt)) Then
            If dt.Rows.Count > 0 Then
                json.Append("{ success: true, msg:'Correcto', ")
                json.Append(" rfc:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("RFC").ToString()) + "', ")
                json.Append(" nombre:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("NOMBRE").ToString()) + "', ")
                json.Append(" taxId:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("TAXID").ToString()) + "', ")
                json.Append(" correo:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("CORREO").ToString()) + "', ")
                json.Append(" credito:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("CREDITO").ToString()) + "', ")
                json.Append(" inicio:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("INICIO").ToString()) + "', ")
                json.Append(" periodicidad:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("PERIODICIDAD").ToString()) + "', ")
                ' Only envio, correoC, telefono and correoCopia are lowercased. The other fields
                ' keep the case stored in the row.
                json.Append(" envio:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("ENVIO").ToString().ToLower()) + "', ")
                json.Append(" correoC:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("CORREOCONTACTO").ToString().ToLower()) + "', ")
                json.Append(" telefono:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("TELEFONOCONTACTO").ToString().ToLower()) + "', ")
                json.Append(" banco:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("BANCO").ToString()) + "', ")
                json.Append(" rfcBanco:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("RFCBANCO").ToString()) + "', ")
                json.Append(" noCuenta:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("NOCUENTA").ToString()) + "', ")
                json.Append(" correoCopia:'" + System.Web.HttpUtility.JavaScriptStringEncode(dt.Rows(0)("CORREOCOPIA").ToString().ToLower()) + "', ")
                json.Append("}")
                Response.ContentType = "text/html"
                Response.Write(json.ToString())
                ' Response.End stops the request at this point, so the method never returns
                ' normally after writing a reply.
                Response.End()

            Else
                'No se encontro el cliente.
                stResult = "{ success:false,msg:'No se encontraron los datos'}"
                Response.ContentType = "text/html"
                Response.Write(stResult)
                Response.End()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Decides whether a client row may be inserted, and is used by insClienteExcel before each
    ''' insert. It returns True when the lookup yields no rows, or when the first row's ERRORNUMBER
    ''' text is exactly "0". Otherwise it puts the reason in strError and returns False. Note that
    ''' getRfcCliente receives the receptor first and the emisor second, the reverse of this
    ''' function's parameter order.
    ''' </summary>
    Public Function buscaCliente(ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal taxId As String, ByRef strError As String) As Boolean
        Dim msg As String = String.Empty
        Dim dtDatos As New DataTable

        If Not Me.DataAccess.getRfcCliente(rfcReceptor, rfcEmisor, taxId, dtDatos) Then
            ' A failed data call reports the DataAccess error with apostrophes removed, so it can
            ' be placed inside a single-quoted msg.
            strError = Me.DataAccess._daError.Replace("'", "")
            Return False
        Else
            If dtDatos.Rows.Count > 0 Then
                If String.Equals(dtDatos.Rows(0)("ERRORNUMBER").ToString(), "0") Then
                    Return True
                Else
                    ' The stored message is made safe for the caller's single-quoted msg text:
                    ' apostrophes become spaces, backslashes are dropped and line breaks become
                    ' spaces.
                    strError = dtDatos.Rows(0)("ERRORMESSAGE").ToString().Trim().Replace("'", " ").Replace("\", "").Replace(Environment.NewLine, " ")
                    Return False
                End If
            Else
                ' An empty result is treated as no conflict, so the row may be inserted.
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Writes the bank name, bank RFC and account number from the first row found for the receptor
    ''' held in Session("usrRfc2"). Both session keys must be set, because ToString on a missing
    ''' value throws before any lookup. The reply goes out through Response.End, so callers receive
    ''' the JSON, not the Boolean.
    ''' </summary>
    Public Function getBancoCliente() As Boolean
        Dim res As Boolean
        Dim msg As String
        Dim rfc As String
        Dim rfcReceptor As String = Session("usrRfc2").ToString()
        rfc = Session("usrRfc").ToString()
        msg = String.Empty
        Dim dtDatos As New DataTable
        Dim json As New System.Text.StringBuilder

        If Me.DataAccess.getBancoCliente(rfcReceptor, dtDatos) Then
            If dtDatos.Rows.Count > 0 Then
                json.Append("{ success: true, msg:'Correcto', ")
                json.Append(" banco:'" + System.Web.HttpUtility.JavaScriptStringEncode(dtDatos.Rows(0)("BANCOEMISOR").ToString()) + "', ")
                json.Append(" rfcBanco:'" + System.Web.HttpUtility.JavaScriptStringEncode(dtDatos.Rows(0)("RFCBANCO").ToString()) + "', ")
                json.Append(" noCuenta:'" + System.Web.HttpUtility.JavaScriptStringEncode(dtDatos.Rows(0)("NOCUENTA").ToString()) + "', ")
                json.Append("}")
                Response.ContentType = "text/html"
                Response.Write(json.ToString())
                Response.End()
            Else
                'No se encontro el cliente.
                msg = "{ success:false,msg:'No se encontraron los datos'}"
                Response.ContentType = "text/html"
                Response.Write(msg)
                Response.End()
            End If
        End If
        Return res
    End Function


    ''' <summary>
    ''' Builds a combo-box style list of issuing banks for the receptor in Session("usrRfc2"), using
    ''' the same totalCount/data layout as loadBancos. totalCount counts every row returned, but
    ''' rows with a blank BANCOEMISOR are left out of data. For example, three rows with one blank
    ''' name give totalCount "3" and two objects.
    ''' </summary>
    Public Sub loadBancoEmisorPago()
        Dim rfcReceptor As String = Session("usrRfc2").ToString()

        Dim dt As New DataTable
        Dim stw As New StringWriter()

        ' When the lookup fails, the method returns without writing anything, so the request ends
        ' with an empty body.
        If Not Me.DataAccess.loadBancoEmisorPago(rfcReceptor, dt) Then
            Exit Sub
        End If

        Dim json As New Jayrock.Json.JsonTextWriter(stw)

        Using json
            With json
                .WriteStartObject()
                .WriteMember("totalCount")
                .WriteString(dt.Rows.Count.ToString())
                .WriteMember("data")
                .WriteStartArray()
                'Los datos a almacenar
                If dt.Rows.Count > 0 Then
                    For Each r As DataRow In dt.Rows
                        If Not String.IsNullOrEmpty(r("BANCOEMISOR").ToString().Trim()) Then
                            .WriteStartObject()
                            .WriteMember("NOMBRE")
                            .WriteString(r("BANCOEMISOR").ToString().Trim())
                            .WriteMember("DATOS")
                            ' DATOS joins the trimmed bank RFC and account number with a hyphen.
                            ' For example, "AAA" and "0123" become "AAA-0123".
                            .WriteString(r("RFCBANCO").ToString().Trim() & "-" & r("NOCUENTA").ToString().Trim())
                            .WriteEndObject()
                        End If
                    Next
                End If

                .WriteEndArray()
                .WriteEndObject()
            End With
        End Using
        Response.ContentType = "text/html"
        Response.Write(stw.ToString)
        Response.End()
    End Sub

    ''' <summary>
    ''' Bulk-loads clients from the first uploaded file. The file must be .xlsx and must contain a
    ''' sheet named "Clientes". Each data row is checked by ValidaInsClienteExcel, then
    ''' buscaCliente, and is inserted only if both pass. A failed row is counted with its reason and
    ''' never stops the loop. Every reply uses success:true: msg1 '1' marks a rejected file or an
    ''' exception, and '0' marks a processed sheet with its saved and unsaved counts.
    ''' </summary>
    Public Sub insClienteExcel()
        Dim resultado As String = String.Empty
        Dim file As System.Web.HttpPostedFile
        Dim rfcNoDuplicado As Boolean = False
        file = Request.Files()(0)
        Dim Extension As String = System.IO.Path.GetExtension(file.FileName).Replace(".", "")

        ' The extension test runs only when the upload has content. An empty stream goes straight
        ' to the workbook load below.
        If file.InputStream.Length > 0 Then
            ' The comparison ignores case, so "XLSX" passes, while "xls" or "csv" produces the
            ' msg1 '1' reply.
            If Not Extension.ToLower.Equals("xlsx") = True Then
                resultado = "{ success:true, msg:'El archivo excel que esta intentando cargar no tiene una extension valida favor de revisar', msg1:'1'}"
            End If
        End If

        ' A non-empty resultado at this point means the extension was rejected, so the workbook is
        ' never opened.
        If String.IsNullOrEmpty(resultado) Then
            Try
                Dim excelPck As New ExcelPackage(file.InputStream)
                Using excelPck
                    Dim wSht As ExcelWorksheet
                    ' Obtener la hoja del archivo excel 
                    wSht = excelPck.Workbook.Worksheets("Clientes")
                    ' numColumnas counts the used columns inclusively. A range from column 1 to
                    ' column 15 gives 15.
                    Dim numCol As Int32 = wSht.Dimension.Start.Column
                    Dim numColFin As Int32 = wSht.Dimension.End.Column
                    Dim numColumnas As Int32 = 0
                    For i As Int32 = numCol To numColFin
                        numColumnas += 1
                    Next
                    'Almacena el valor de cada celda recorrida
                    Dim row As String() = New String(numColumnas) {}
                    Dim sb As New System.Text.StringBuilder
                    Dim sbError As New System.Text.StringBuilder
                    Dim cLibro As Int32 = 0
                    Dim cLibroError As Int32 = 0
                    ' Starting one row below the first used row treats that row as a header, which
                    ' is never validated or inserted.
                    For r As Int32 = wSht.Dimension.Start.Row + 1 To wSht.Dimension.End.Row
                        For c As Int32 = wSht.Dimension.Start.Column To wSht.Dimension.End.Column
                            ' Sheet column c goes to index c - 1, so column A lands in row(0).
                            ' Empty cells become "", and every value is trimmed.
                            row(c - 1) = If(wSht.Cells(r, c).Value Is Nothing, String.Empty, wSht.Cells(r, c).Value.ToString().Trim())
                        Next
                        'Validar que los datos del cliente que se esta tratando de ingresar sean validos
                        If ValidaInsClienteExcel(row, resultado) Then
                            ' Verificamos que el rfc no se duplique en la base de datos
                            rfcNoDuplicado = False
                            Dim res As String = String.Empty

                            ' The emisor RFC comes from row(13) (column N), the receptor RFC from
                            ' row(0) (column A) and the tax id from row(14) (column O). When
                            ' buscaCliente returns False, res holds its reason.
                            If buscaCliente(row(13), row(0), row(14), res) Then
                                rfcNoDuplicado = True
                            End If

                            If rfcNoDuplicado Then
                                If Me.DataAccess.insClientes(row) Then
                                    cLibro += 1
                                Else
                                    ' Si no se pudo guardar el registro, registramos el error en la descripcion
                                    resultado = "<br>*RFC: " + row(0).ToString() + ". " + Me.DataAccess._daError.Trim().Replace("'", " ").Replace("\", "").Replace(Environment.NewLine, " ")
                                    sbError.AppendLine(resultado)
                                    cLibroError = cLibroError + 1
                                End If
                            Else
                                resultado = "<br>*RFC: " + row(0).ToString() + ". " + res
                                sbError.AppendLine(resultado)
                                cLibroError = cLibroError + 1
                            End If
                        Else
                            ' Here resultado carries whatever ValidaInsClienteExcel left in it,
                            ' and that text becomes the reason for this row.
                            resultado = "<br>*RFC: " + row(0).ToString() + ". " + resultado
                            sbError.AppendLine(resultado)
                            cLibroError = cLibroError + 1
                        End If

                    Next
                    ' For example, five data rows with three inserts give "Clientes guardados
                    ' correctamente: 3.<br>Clientes no guardados: 2. <br>Descripción:" followed by
                    ' the two error lines. The description is added only when at least one row
                    ' failed.
                    sb.Append(" {success:true, ")
                    sb.Append("msg:'Clientes guardados correctamente: " + cLibro.ToString() + ".<br>")
                    sb.Append("Clientes no guardados: " + cLibroError.ToString() + ". <br>")
                    If cLibroError > 0 Then
                        sb.Append("Descripción:" + sbError.ToString())
                    End If
                    sb.Append("', msg1:'0'}")
                    ' AppendLine adds Environment.NewLine after each error line. Those breaks are
                    ' turned into spaces so the msg literal stays on one line.
                    resultado = sb.ToString().Replace(Environment.NewLine, " ")
                    excelPck.Dispose()
                End Using
            Catch ex As Exception
                resultado = "{ success:true, msg:'Error al cargar el archivo excel favor de validar el archivo', msg1:'1'}"
            End Try
        End If

        Response.ContentType = "text/html"
        Response.Write(resultado)
        Response.End()

    End Sub
#End Region

#Region "catalogoBanco"

    ''' <summary>
    ''' Lists the bank catalogue for the user in Session("usrRfc"), passing the action text
    ''' "LoadBanco" to the data layer. The reply has totalCount (the row count, written as a string)
    ''' and a data array with one object per row. When the lookup fails, nothing is written.
    ''' </summary>
    Public Sub loadBancos()
        Dim Data As New DataTable

        If (Me.DataAccess.loadBancos(Data, CStr(Session("usrRfc")), "LoadBanco")) Then
            Dim json As System.IO.StringWriter
            Dim writer As JsonTextWriter
            json = New System.IO.StringWriter
            writer = New JsonTextWriter(json)
            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(Data.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()

                    'Los datos a almacenar
                    If Data.Rows.Count > 0 Then
                        For Each r As DataRow In Data.Rows
                            .WriteStartObject()
                            .WriteMember("ID")
                            ' WriteNumber is given text, so BANCOID must hold numeric text for the
                            ' output to be a valid number token.
                            .WriteNumber(r("BANCOID").ToString().Trim())
                            .WriteMember("RFC")
                            .WriteString(r("RFC").ToString().Trim())
                            .WriteMember("NOMBRE")
                            .WriteString(r("NOMBRE").ToString().Trim())
                            .WriteMember("CLABE")
                            .WriteString(r("CLABE").ToString().Trim())
                            .WriteMember("CUENTA")
                            .WriteString(r("CUENTA").ToString().Trim())
                            .WriteMember("MONEDA")
                            .WriteString(r("MONEDA").ToString().Trim())
                            .WriteMember("SWIFTID")
                            .WriteString(r("SWIFTID").ToString().Trim())
                            .WriteMember("RFCEMISORES")
                            .WriteString(r("RFCEMISORES").ToString().Trim())
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
            Response.ContentType = "text/html"
            Response.Write(json.ToString)
            Dim strResponse As String = json.ToString()
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Creates a bank record from seven request parameters. Each one must be present, because Trim
    ''' on a missing parameter throws. The reply is an object literal with success and msg. On
    ''' failure, msg carries the DataAccess error.
    ''' </summary>
    Public Sub insBanco()
        Dim rfc As String
        Dim nombre As String
        Dim cuenta As String
        Dim clabe As String
        Dim swiftId As String
        Dim moneda As String
        Dim rfcEmisores As String

        rfc = Request.Params("rfc").Trim()
        nombre = Request.Params("Nombre").Trim()
        clabe = Request.Params("Clabe").Trim()
        cuenta = Request.Params("Cuenta").Trim()
        swiftId = Request.Params("SwiftID").Trim()
        moneda = Request.Params("Moneda").Trim()
        rfcEmisores = Request.Params("rfcEmisores").Trim()
        Dim res As String = String.Empty

        ' Arguments are passed in the order rfc, nombre, clabe, cuenta, swiftId, moneda,
        ' rfcEmisores. In updBanco, moneda comes before swiftId, so each call must match its own
        ' DataAccess signature.
        If (Me.DataAccess.insBanco(rfc, nombre, clabe, cuenta, swiftId, moneda, rfcEmisores)) Then
            res = "{ success:true, msg:'Banco guardado correctamente'}"
        Else
            ' Removing vbCr first leaves no vbCrLf pairs, so the net effect strips every CR, every
            ' LF and every apostrophe. For example, "a'b" + CRLF + "c" becomes "abc".
            res = "{ success:false, msg:'" + Me.DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
        End If
        Response.ContentType = "text/html"
        Response.Write(res)
        Response.End()
    End Sub


    ''' <summary>
    ''' Deletes the bank whose numeric id comes from the "id" parameter. CInt rejects non-numeric
    ''' text before the data call, and the reply uses the same success/msg shape as insBanco.
    ''' </summary>
    Public Sub delBanco()
        Dim idBanco As Integer
        idBanco = CInt(Me.Request.Params("id").Trim())
        Dim res As String = String.Empty
        If (Me.DataAccess.delBanco(idBanco)) Then
            res = "{ success:true, msg:'Banco eliminado correctamente'}"
        Else
            res = "{ success:false, msg:'" + Me.DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(res)
        Response.End()
    End Sub

    ''' <summary>
    ''' Updates an existing bank by id. Unlike the other fields, cuenta and moneda are passed
    ''' exactly as received, without Trim. As a result, a missing cuenta or moneda does not throw
    ''' here, while any other missing parameter does.
    ''' </summary>
    Public Sub updBanco()
        Dim idBanco As Integer = CInt(Me.Request.Params("id").Trim())
        Dim nombre As String
        Dim rfc As String
        Dim cuenta As String
        Dim clabe As String
        Dim swiftId As String
        Dim moneda As String
        Dim rfcEmisores As String

        rfc = Me.Request.Params("rfc").Trim()
        nombre = Me.Request.Params("nombre").Trim()
        clabe = Me.Request.Params("clabe").Trim()
        cuenta = Me.Request.Params("cuenta")
        moneda = Me.Request.Params("moneda")
        swiftId = Me.Request.Params("swiftId").Trim()
        rfcEmisores = Me.Request.Params("rfcEmisores").Trim()

        Dim res As String = String.Empty

        If (Me.DataAccess.updBanco(idBanco, rfc, nombre, clabe, cuenta, moneda, swiftId, rfcEmisores)) Then
            res = "{ success:true, msg:'Banco actualizado correctamente'}"
        Else
            res = "{ success:false, msg:'" + Me.DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") + "'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(res)
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns one bank as an object literal for an edit form. The column values are joined to the
    ''' text as stored, with no encoding, and only swiftId is lowercased. When the lookup call
    ''' fails, nothing is written.
    ''' </summary>
    Public Sub getBanco()
        Dim idBanco As String = Me.Request.Params("id").Trim()
        Dim res As String
        Dim json As System.Text.StringBuilder
        Dim dt As New System.Data.DataTable

        res = String.Empty
        json = New System.Text.StringBuilder
        If (Me.DataAccess.getBanco(CInt(idBanco), dt)) Then
            If dt.Rows.Count > 0 Then
                json.Append("{ success: true, msg:'Correcto', ")
                ' The "+" here joins a String with a DataRow Object, so VB converts the column
                ' value to text at run time.
                json.Append(" rfc:'" + dt.Rows(0)("RFC") + "', ")
                json.Append(" nombre:'" + dt.Rows(0)("NOMBRE") + "', ")
                json.Append(" clabe:'" + dt.Rows(0)("CLABE") + "', ")
                json.Append(" cuenta:'" + dt.Rows(0)("CUENTA") + "', ")
                json.Append(" moneda:'" + dt.Rows(0)("MONEDA") + "', ")
                json.Append(" swiftId:'" + dt.Rows(0)("SWIFTID").ToString().ToLower() + "',")
                json.Append(" rfcEmisores:'" + dt.Rows(0)("RFCEMISORES") + "'")
                json.Append("}")
                Response.ContentType = "text/html"
                Response.Write(json.ToString())
                Response.End()
            Else
                'No se encontro el banco.
                res = "{ success:false,msg:'No se encontraron los datos'}"
                Response.ContentType = "text/html"
                Response.Write(res)
                Response.End()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reuses the getBanco lookup with the "idBanco" parameter and replies with only the account
    ''' number, under the name cuentaB.
    ''' </summary>
    Public Sub getCuentaBeneficiario()
        Dim idBanco As String = Me.Request.Params("idBanco").Trim()
        Dim msg As String
        Dim json As System.Text.StringBuilder
        Dim dt As New System.Data.DataTable

        msg = String.Empty
        json = New System.Text.StringBuilder
        If (Me.DataAccess.getBanco(CInt(idBanco), dt)) Then
            If dt.Rows.Count > 0 Then
                json.Append("{ success: true, msg:'Correcto', ")
                json.Append("cuentaB:'" + dt.Rows(0)("CUENTA").ToString() + "'")
                json.Append("}")
                Response.ContentType = "text/html"
                Response.Write(json.ToString())
                Response.End()
            Else
                'No se encontro el banco.
                msg = "{ success:false,msg:'No se encontraron los datos'}"
                Response.ContentType = "text/html"
                Response.Write(msg)
                Response.End()

            End If
        End If
    End Sub

#End Region

#Region "Facturas"
    ''' <summary>
    ''' Returns one page of invoices for a grid. Filters come from request parameters: serie, folio,
    ''' RFCs and status are uppercased, and the dates have their slashes removed. The user scope
    ''' comes from the session keys usrRfc, usrRfc2 and usrAdmin. The data layer returns every
    ''' matching row, and paging happens here in memory. totalCount is the full match count, while
    ''' data holds only the rows from start to start + limit - 1.
    ''' </summary>
    Public Sub loadFacturas()

        Dim start As String = Me.Request.Params("start").Trim()
        Dim limit As String = Me.Request.Params("limit").Trim()
        Dim sort As String = Me.Request.Params("sort").Trim()
        Dim dir As String = Me.Request.Params("dir").Trim()
        Dim fecha1 As String = Me.Request.Params("fecha1").Trim().Replace("/", "")
        Dim fecha2 As String = Me.Request.Params("fecha2").Trim().Replace("/", "")
        Dim serie As String = Me.Request.Params("serie").ToUpper().Trim()
        Dim folio As String = Me.Request.Params("folio").ToUpper().Trim()
        Dim rfcE As String = Me.Request.Params("rfcE").ToUpper().Trim()
        Dim rfcR As String = Me.Request.Params("rfcR").ToUpper().Trim()
        Dim estatus As String = Me.Request.Params("estatus").ToUpper().Trim()
        Dim facturaId As String = String.Empty
        ' facturaId is optional. When it is absent, an empty string is passed so the data layer is
        ' not restricted to one invoice.
        If (Not IsNothing(Me.Request.Params("facturaId"))) Then
            facturaId = Me.Request.Params("facturaId").Trim()
        End If
        Dim data As New DataTable
        Dim stw As New StringWriter()
        Dim json As New JsonTextWriter(stw)

        If (Me.DataAccess.getFacturas(serie, folio, rfcE, rfcR, fecha1, fecha2, sort, dir, estatus, CStr(Session("usrRfc")), CStr(Session("usrRfc2")), CStr(Session("usrAdmin")), data, facturaId)) Then
            Using json
                With json
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(data.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()
                    If data.Rows.Count > 0 Then
                        ' When the page runs past the last row, limit shrinks to fit. For example,
                        ' 45 rows with start 40 and limit 20 give upperBound 60, so limit drops by
                        ' 15 to 5 and rows 40 to 44 are written.
                        Dim upperBound As Integer = CInt(start) + CInt(limit)
                        Dim canRows As Integer = data.Rows.Count
                        If (upperBound > canRows) Then
                            ' limit is a String. VB converts it to a number for the subtraction
                            ' and stores the result back as text, which CInt reads again in the
                            ' loop bound.
                            limit -= (upperBound - canRows)
                        End If
                        Dim fechaE As String = String.Empty
                        Dim fechaR As String = String.Empty
                        For i As Integer = CInt(start) To CInt(start) + CInt(limit) - 1
                            fechaE = data.Rows(i)("FECHAE").ToString().Trim()
                            fechaR = data.Rows(i)("FECHAR").ToString().Trim()
                            ' The stored dates must have at least eight characters, or Substring
                            ' throws. The first four, next two and next two characters are joined
                            ' with slashes, so "12345678" becomes "1234/56/78".
                            fechaE = fechaE.Substring(0, 4) + "/" + fechaE.Substring(4, 2) + "/" + fechaE.Substring(6, 2)
                            fechaR = fechaR.Substring(0, 4) + "/" + fechaR.Substring(4, 2) + "/" + fechaR.Substring(6, 2)
                            .WriteStartObject()
                            .WriteMember("ID")
                            .WriteNumber(data.Rows(i)("ID").ToString().Trim())
                            .WriteMember("SERIE")
                            .WriteString(data.Rows(i)("SERIE").ToString().Trim())
                            .WriteMember("FOLIO")
                            .WriteString(data.Rows(i)("FOLIO").ToString().Trim())
                            .WriteMember("VERSION")
                            .WriteString(data.Rows(i)("VERSION").ToString().Trim())
                            .WriteMember("ESTATUS")
                            .WriteString(data.Rows(i)("ESTATUS").ToString().Trim())
                            .WriteMember("RFC")
                            .WriteString(data.Rows(i)("RFCE").ToString().Trim())
                            .WriteMember("NOMBRE")
                            .WriteString(data.Rows(i)("NOMBREE").ToString().Trim())
                            .WriteMember("RFC2")
                            .WriteString(data.Rows(i)("RFCR").ToString().Trim())
                            .WriteMember("NOMBRE2")
                            .WriteString(data.Rows(i)("NOMBRER").ToString().Trim())
                            .WriteMember("FECHA")
                            .WriteString(fechaE)
                            .WriteMember("FECHA2")
                            .WriteString(fechaR)
                            .WriteMember("TOTAL")
                            ' Commas become dots so the number token uses a dot as its decimal
                            ' mark. For example, "1500,25" is written as 1500.25.
                            .WriteNumber(data.Rows(i)("TOTAL").ToString().Trim().Replace(",", "."))
                            .WriteMember("ESTATUSID")
                            .WriteNumber(data.Rows(i)("ESTATUSID").ToString().Trim())
                            .WriteMember("UUID")
                            .WriteString(data.Rows(i)("UUID").ToString().Trim())
                            .WriteMember("MONEDADR")
                            .WriteString(data.Rows(i)("MONEDA").ToString().Trim())
                            .WriteMember("SALDO")
                            ' SALDO is written as a string, while TOTAL and ESTATUSID are written
                            ' as numbers, so the client receives these fields with different JSON
                            ' types.
                            .WriteString(data.Rows(i)("SALDO").ToString().Trim())
                            .WriteMember("ESTATUSSAT")
                            .WriteString(data.Rows(i)("ESTATUSSAT").ToString().Trim())
                            .WriteMember("MOTIVOSALDADA")
                            .WriteString(data.Rows(i)("MOTIVOSALDADA").ToString().Trim())
                            .WriteEndObject()
                        Next
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
            Response.ContentType = "text/html"
            Response.Write(stw.ToString)
            Response.End()
        End If
    End Sub
#End Region

End Class
