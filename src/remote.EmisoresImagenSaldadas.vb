Imports System.IO
Imports System.Web
Imports System.Configuration
Imports Jayrock.Json
Imports cfdi

Partial Public Class remote
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Serves one page of the notes applied to invoice facId as JSON for a paged grid. totalCount
    ''' counts every row DataAccess.loadNotasAplicadas returned, and data holds only rows start to
    ''' start+limit-1 of that table. When the query fails nothing is written, so the client gets an
    ''' empty body. A missing start, limit, sort, dir or facId parameter makes Trim throw before any
    ''' query runs.
    ''' </summary>
    Sub loadNotasAplicadas()
        Dim start As String = Request.Params("start").Trim
        Dim limit As String = Request.Params("limit").Trim
        Dim sort As String = Request.Params("sort").Trim
        Dim dir As String = Request.Params("dir").Trim
        Dim facId As String = Request.Params("facId").Trim
        Dim listaResult As New DataTable
        Dim sw As New IO.StringWriter
        Dim writer As New JsonTextWriter(sw)
        ' All five request values go to the query, but the page window below is still cut from
        ' whatever rows come back.
        Dim resultProcess As Boolean = Me.DataAccess.loadNotasAplicadas(start, limit, sort, dir, facId, listaResult)
        If resultProcess Then
            Using (writer)
                writer.WriteStartObject()
                writer.WriteMember("totalCount")
                ' totalCount is the size of the whole table, not of the page, so the grid can work
                ' out how many pages exist.
                writer.WriteString(listaResult.Rows.Count.ToString)
                writer.WriteMember("data")
                writer.WriteStartArray()
                If listaResult.Rows.Count > 0 Then
                    ' end_ is the exclusive end index of the requested page.
                    Dim end_ As Integer = CInt(start) + CInt(limit)
                    Dim iLength As Integer = listaResult.Rows.Count
                    ' Clamps the last page to the rows that exist. With start 20, limit 10 and 25
                    ' rows, end_ is 30 and limit becomes 10 - 5 = 5, so the loop emits rows 20 to
                    ' 24. limit is a String, so the subtraction converts it and stores the result
                    ' back as text for CInt to read again.
                    If end_ > iLength Then
                        limit -= (end_ - iLength)
                    End If
                    Dim fecha As String = String.Empty
                    For i As Integer = CInt(start) To CInt(start) + CInt(limit) - 1
                        fecha = listaResult.Rows(i)("FECHA").ToString.Trim
                        ' FECHA must be yyyyMMdd text of at least eight characters. It is reshaped
                        ' to yyyy/MM/dd, and a shorter value makes Substring throw.
                        fecha = fecha.Substring(0, 4) & "/" & fecha.Substring(4, 2) & "/" & fecha.Substring(6, 2)
                        writer.WriteStartObject()
                        writer.WriteMember("ID")
                        ' ID is written as a JSON number while every other field is a string, so
                        ' NOTAID must hold numeric text.
                        writer.WriteNumber(listaResult.Rows(i)("NOTAID").ToString.Trim)
                        writer.WriteMember("SERIE")
                        writer.WriteString(listaResult.Rows(i)("SERIE").ToString.Trim)
                        writer.WriteMember("FOLIO")
                        writer.WriteString(listaResult.Rows(i)("FOLIO").ToString.Trim)
                        writer.WriteMember("ESTATUS")
                        writer.WriteString(listaResult.Rows(i)("ESTATUS").ToString.Trim)
                        writer.WriteMember("COMENTARIO")
                        writer.WriteString(listaResult.Rows(i)("COMENTARIO").ToString.Trim)
                        writer.WriteMember("IMPORTE")
                        writer.WriteString(listaResult.Rows(i)("IMPORTE").ToString.Trim)
                        writer.WriteMember("FECHA")
                        writer.WriteString(fecha)
                        writer.WriteMember("USUARIO")
                        writer.WriteString(listaResult.Rows(i)("USUARIO").ToString.Trim)
                        writer.WriteEndObject()
                    Next
                End If
                writer.WriteEndArray()
                writer.WriteEndObject()
            End Using
            ' The body is JSON although the content type says text/html. Response.End stops the
            ' request after the write, so no page markup follows.
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Writes _resultado to a new text file under the PathLogs setting and returns True, or False
    ''' if anything throws. The name is PathLogs + session user + yyyyMMdd_HHmmss + .txt for tipo
    ''' "1", with correo_ before the user for tipo "2". Any other tipo leaves fileLog empty, so the
    ''' StreamWriter constructor throws and False is returned. The parts are concatenated directly,
    ''' so PathLogs must end with a path separator.
    ''' </summary>
    Public Function escribirLog(ByVal _resultado As String, Optional ByVal tipo As String = "1") As Boolean
        Dim fileLog As String = String.Empty
        Dim fecha As String = String.Empty
        Dim tiempo As String = String.Empty
        Try
            fecha = Date.Now.ToString("yyyyMMdd")
            tiempo = Date.Now.ToString("HHmmss")
            If (tipo = "1") Then

                fileLog = ConfigurationManager.AppSettings("PathLogs") + Session("usuario") + Date.Now.ToString("yyyyMMdd_HHmmss") + ".txt"
            End If
            If (tipo = "2") Then

                fileLog = ConfigurationManager.AppSettings("PathLogs") + "correo_" + Session("usuario") + Date.Now.ToString("yyyyMMdd_HHmmss") + ".txt"
            End If


            ' StreamWriter(path) creates or overwrites the file, so two logs for the same user and
            ' type within the same second leave only the later one.
            Dim sw As StreamWriter = New StreamWriter(fileLog)
            sw.WriteLine(vbLf + "--------------------------------------------------------------------")
            sw.WriteLine(" Usuario:" & vbTab & Session("usuario"))
            sw.WriteLine(" Fecha:" + vbTab + Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            sw.WriteLine(vbLf + "--------------------------------------------------------------------" + vbCrLf)
            ' The <br> tags used in HTML messages become line breaks in the log file.
            sw.Write(_resultado.Replace("<br>", vbCrLf) + vbCrLf)
            sw.Flush()
            sw.Close()
            Return True
        Catch ex As Exception
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Logs an error and the module it came from to PathLogs + correo_ + yyyyMMdd_HHmmss + .txt,
    ''' with no user in the name. It returns False instead of throwing when the write fails.
    ''' </summary>
    Public Function Rastro(ByVal _error As String, ByVal modulo As String) As Boolean
        Dim fileLog As String = String.Empty
        Dim fecha As String = String.Empty
        Dim tiempo As String = String.Empty
        Try
            fileLog = ConfigurationManager.AppSettings("PathLogs") + "correo_" + Date.Now.ToString("yyyyMMdd_HHmmss") + ".txt"
            Dim sw As StreamWriter = New StreamWriter(fileLog)
            sw.WriteLine(vbLf + "--------------------------------------------------------------------")
            sw.WriteLine(" Error: " + _error)
            sw.WriteLine(" Modulo: " + modulo)
            sw.WriteLine(vbLf + "--------------------------------------------------------------------" + vbCrLf)
            sw.Flush()
            sw.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns every emitter row from DataAccess.getEmisores as JSON, renaming the 301* and 302*
    ''' columns to the rec* keys the client reads. No paging is applied, so totalCount equals the
    ''' number of objects in data. Nothing is written when the query fails.
    ''' </summary>
    Sub loadEmisores()
        Dim listaEmisores As New DataTable
        Dim success As Boolean = Me.DataAccess.getEmisores(listaEmisores)
        Dim res As String
        If success Then
            Dim sw As New IO.StringWriter
            Dim writer As New JsonTextWriter(sw)
            Using (writer)
                writer.WriteStartObject()
                writer.WriteMember("totalCount")
                writer.WriteString(listaEmisores.Rows.Count.ToString)
                writer.WriteMember("data")
                writer.WriteStartArray()
                If (listaEmisores.Rows.Count > 0) Then
                    For Each dr As DataRow In listaEmisores.Rows
                        writer.WriteStartObject()
                        writer.WriteMember("recRfc")
                        writer.WriteString(dr("301rfc").ToString.Trim)
                        writer.WriteMember("recNombre")
                        writer.WriteString(dr("301nombre").ToString.Trim)
                        writer.WriteMember("recLicencia")
                        writer.WriteString(dr("301licencia").ToString.Trim)
                        writer.WriteMember("recSmtpDir")
                        writer.WriteString(dr("302smtp").ToString.Trim)
                        writer.WriteMember("recSmtpPort")
                        writer.WriteString(dr("302puertoSmtp").ToString.Trim)
                        writer.WriteMember("recMailFrom")
                        writer.WriteString(dr("302cuentaSalida").ToString.Trim)
                        ' recMailPass is always sent empty, so the stored mail password never
                        ' leaves the server through this list.
                        writer.WriteMember("recMailPass")
                        writer.WriteString(String.Empty)
                        writer.WriteMember("recMailSsl")
                        writer.WriteString(dr("302autentificacionSsl").ToString.Trim)
                        writer.WriteMember("recMailUserName")
                        writer.WriteString(dr("302usuario").ToString.Trim)
                        writer.WriteMember("recSerie")
                        writer.WriteString(dr("301serie").ToString.Trim)
                        writer.WriteMember("recLugarExp")
                        writer.WriteString(dr("301lugarExpedicion").ToString.Trim)
                        writer.WriteMember("recRegimenF")
                        writer.WriteString(dr("301regimenFiscal").ToString.Trim)
                        writer.WriteMember("recFormatoPdf")
                        writer.WriteString(dr("301formatoPdf").ToString.Trim)
                        writer.WriteEndObject()
                    Next
                End If
                writer.WriteEndArray()
                writer.WriteEndObject()
            End Using
            Response.ContentType = "text/html"
            Response.Write(sw.ToString())
            res = sw.ToString()
            Response.End()
        End If
    End Sub
    ''' <summary>
    ''' Reads every emitter field from the request and answers with a success or failure literal. A
    ''' missing parameter makes Trim throw before the insert is attempted.
    ''' </summary>
    Sub insEmisor()
        Dim rfc As String = Request.Params("rfc").Trim
        Dim razonS As String = Request.Params("razonS").Trim
        Dim licencia As String = Request.Params("licencia").Trim
        Dim smtpD As String = Request.Params("smtpD").Trim
        Dim smtpP As String = Request.Params("smtpP").Trim
        Dim mail As String = Request.Params("mail").Trim
        Dim mailP As String = Request.Params("mailP").Trim
        Dim mailA As String = Request.Params("mailA").Trim
        Dim mailUser As String = Request.Params("mailUser").Trim
        Dim mailPass As String = Request.Params("mailPass").Trim
        Dim mailDominio As String = Request.Params("mailDominio").Trim
        Dim serie As String = Request.Params("serie").Trim
        Dim lugarExp As String = Request.Params("lugarExp").Trim
        Dim regimenF As String = Request.Params("regimenF").Trim
        Dim formatoPdf As String = Request.Params("formatoPdf").Trim
        Dim msj As String = String.Empty
        ' The arguments are matched to insEmisor by position and all are strings, so a swapped
        ' pair would not be caught by the compiler.
        If Me.DataAccess.insEmisor(rfc, razonS, licencia, smtpD, smtpP, mail, mailP, mailA, mailUser,
                               mailPass, mailDominio, serie, lugarExp, regimenF, formatoPdf) Then
            ' Replies are JavaScript object literals with unquoted keys and single-quoted strings,
            ' not strict JSON, so the client must parse them leniently.
            msj = "{ success:true, msg:'Emisor registrado correctamente'}"
        Else
            ' _daError is stripped of single quotes and of every CR and LF. This keeps it from
            ' ending the single-quoted msg early or splitting the reply across lines.
            msj = "{ success:false, msg:'" _
            & Me.DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") & "'}"
        End If
        Response.ContentType = "text/html"
        Response.Write(msj)
        Response.End()
    End Sub
    ''' <summary>
    ''' Follows the same flow as insEmisor, but mailPass and mailDominio are neither read nor
    ''' passed, so the update call receives thirteen values.
    ''' </summary>
    Sub updEmisor()
        Dim rfc As String = Request.Params("rfc").Trim
        Dim razonS As String = Request.Params("razonS").Trim
        Dim licencia As String = Request.Params("licencia").Trim
        Dim smtpD As String = Request.Params("smtpD").Trim
        Dim smtpP As String = Request.Params("smtpP").Trim
        Dim mail As String = Request.Params("mail").Trim
        Dim mailP As String = Request.Params("mailP").Trim
        Dim mailA As String = Request.Params("mailA").Trim
        Dim mailUser As String = Request.Params("mailUser").Trim
        Dim serie As String = Request.Params("serie").Trim
        Dim lugarExp As String = Request.Params("lugarExp").Trim
        Dim regimenF As String = Request.Params("regimenF").Trim
        Dim formatoPdf As String = Request.Params("formatoPdf").Trim
        Dim msj As String = String.Empty
        If Me.DataAccess.updEmisor(rfc, razonS, licencia, smtpD, smtpP, mail, mailP, mailA,
                               mailUser, serie, lugarExp, regimenF, formatoPdf) Then
            msj = "{ success:true, msg:'Emisor actualizado correctamente'}"
        Else
            msj = "{ success:false, msg:'" _
            & Me.DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") & "'}"
        End If
        Response.ContentType = "text/html"
        Response.Write(msj)
        Response.End()
    End Sub

    ''' <summary>
    ''' Deletes the emitter identified by rfc and answers with the same success/msg literal shape as
    ''' insert and update.
    ''' </summary>
    Sub delEmisor()
        Dim rfc As String = Request.Params("rfc").Trim
        Dim msj As String = String.Empty
        If Me.DataAccess.delEmisor(rfc) Then
            msj = "{ success:true, msg:'Emisor eliminado correctamente'}"
        Else
            msj = "{ success:false, msg:'" _
            & Me.DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") & "'}"
        End If
        Response.ContentType = "text/html"
        Response.Write(msj)
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns the welcome image as base64 inside a success literal. A failed query and an empty
    ''' table both yield an empty byte array, so the client still gets success:true with bytes:''.
    ''' Only an exception, such as 103imagen not holding a byte array, gives success:false.
    ''' </summary>
    Sub loadImgBienvenida()
        Dim msj As String = String.Empty
        Dim bytes As Byte()
        Dim x As String = String.Empty
        Dim listaRes As New DataTable
        Try
            If Me.DataAccess.getImgBienvenida(listaRes) Then
                If (listaRes.Rows.Count > 0) Then
                    bytes = DirectCast(listaRes.Rows(0)("103imagen"), Byte())
                Else
                    bytes = New Byte() {}
                End If
            Else
                bytes = New Byte() {}
            End If
            Dim base64 As String = Convert.ToBase64String(bytes)
            msj = "{ success:true, bytes:'" & base64 & "'}"

        Catch ex As Exception
            ' The full exception text is sent, with quotes and line breaks removed for the same
            ' reason as in insEmisor.
            msj = "{ success:false, msg:'" _
                & ex.ToString.Replace("',", "").Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "") & "' }"
        End Try
        Response.ContentType = "text/html"
        Response.Write(msj)
        Response.End()
    End Sub

    ''' <summary>
    ''' Stores the first uploaded file as the welcome image after two checks, size first and then
    ''' extension. The second check runs only if the first passed, so at most one error message is
    ''' reported.
    ''' </summary>
    Sub uploadImgBienvenida()
        Dim success As Boolean = True
        Dim msj As String = String.Empty
        Dim msjError As String = String.Empty
        Dim file As HttpPostedFile = Request.Files(0)
        Dim fileData As Byte() = New Byte(file.ContentLength - 1) {}
        ' Dividing with / yields a Double that is rounded when stored in the Integer. For example,
        ' 5,243,392 bytes gives 5120.5, which rounds to even 5120 and still passes the 5120 KB
        ' limit below.
        Dim tamanio As Integer = fileData.Length / 1024 'KB 1024 y MB 1048576
        Dim stream As IO.Stream = file.InputStream
        stream.Read(fileData, 0, file.ContentLength)
        ' The extension comes only from the client-supplied file name. It is lowercased so PNG and
        ' png both match.
        Dim sExt As String = System.IO.Path.GetExtension(file.FileName).Replace(".", "").ToLower
        If tamanio > 5120 Then
            msjError = "El archivo excede el tamaño permitido<br>Tamaño Maximo 5 Mb"
            success = False
        End If
        If success Then
            If Not (sExt.Equals("png") Or sExt.Equals("jpg") Or sExt.Equals("jpeg") Or sExt.Equals("gif")) Then
                msjError = "El archivo tiene una extension incorrecta<br>Extensiones permitidas PNG, JPG, JPEG, GIF"
                success = False
            End If
        End If
        If success Then
            If DataAccess.insImgBienvenida(fileData) Then
                ' On success msjError carries the confirmation text, because the same variable
                ' feeds msg in both outcomes.
                msjError = "Archivo Almacenado Correctamente"
            Else
                msjError = DataAccess._daError.Trim.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "")
                success = False
            End If
        End If
        ' success.ToString gives True or False, lowercased here to the literal forms true and
        ' false.
        msj = "{ success:" & success.ToString.ToLower & ", msg:'" & msjError & "'}"
        Response.ContentType = "text/html"
        Response.Write(msj)
        Response.End()
    End Sub

    ''' <summary>
    ''' Works like loadNotasAplicadas for settled-invoice records, except that
    ''' DataAccess.loadFSaldada receives only facId. Row order is therefore whatever that query
    ''' returns, and the start/limit window is cut from its full result here.
    ''' </summary>
    Sub loadFSaldada()
        Dim start As String = Request.Params("start").Trim
        Dim limit As String = Request.Params("limit").Trim
        Dim sort As String = Request.Params("sort").Trim
        Dim dir As String = Request.Params("dir").Trim
        Dim facId As String = Request.Params("facId").Trim
        Dim listaResult As New DataTable
        Dim sw As New IO.StringWriter
        Dim writer As New JsonTextWriter(sw)
        Dim resultProcess As Boolean = Me.DataAccess.loadFSaldada(facId, listaResult)
        If resultProcess Then
            Using (writer)
                writer.WriteStartObject()
                writer.WriteMember("totalCount")
                writer.WriteString(listaResult.Rows.Count.ToString)
                writer.WriteMember("data")
                writer.WriteStartArray()
                If listaResult.Rows.Count > 0 Then
                    Dim end_ As Integer = CInt(start) + CInt(limit)
                    Dim iLength As Integer = listaResult.Rows.Count
                    If end_ > iLength Then
                        limit -= (end_ - iLength)
                    End If
                    Dim fechaSal As String = String.Empty
                    Dim fechaAplicada As String = String.Empty
                    For i As Integer = CInt(start) To CInt(start) + CInt(limit) - 1
                        ' FECHASALDADA and FECHAAPLICADA must both be yyyyMMdd text; each is
                        ' reshaped to yyyy/MM/dd.
                        fechaSal = listaResult.Rows(i)("FECHASALDADA").ToString.Trim
                        fechaSal = fechaSal.Substring(0, 4) & "/" & fechaSal.Substring(4, 2) & "/" & fechaSal.Substring(6, 2)
                        fechaAplicada = listaResult.Rows(i)("FECHAAPLICADA").ToString.Trim
                        fechaAplicada = fechaAplicada.Substring(0, 4) & "/" & fechaAplicada.Substring(4, 2) & "/" & fechaAplicada.Substring(6, 2)
                        writer.WriteStartObject()
                        writer.WriteMember("ID")
                        writer.WriteNumber(listaResult.Rows(i)("ID").ToString.Trim)
                        writer.WriteMember("FACTURAID")
                        writer.WriteString(listaResult.Rows(i)("FACTURAID").ToString.Trim)
                        writer.WriteMember("MOTIVO")
                        writer.WriteString(listaResult.Rows(i)("MOTIVO").ToString.Trim)
                        writer.WriteMember("FECHASALDADA")
                        writer.WriteString(fechaSal)
                        writer.WriteMember("FECHAAPLICADA")
                        writer.WriteString(fechaAplicada)
                        writer.WriteMember("COMENTARIO")
                        writer.WriteString(listaResult.Rows(i)("COMENTARIO").ToString.Trim)
                        writer.WriteMember("MONTO")
                        writer.WriteString(listaResult.Rows(i)("MONTO").ToString.Trim)
                        writer.WriteMember("USUARIO")
                        writer.WriteString(listaResult.Rows(i)("USUARIO").ToString.Trim)
                        writer.WriteEndObject()
                    Next
                End If
                writer.WriteEndArray()
                writer.WriteEndObject()
            End Using
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Records an invoice settled without a payment complement. Every parameter is read inside the
    ''' Try, so a missing one or a non-numeric fecSaldada ends in the generic error reply plus a log
    ''' entry with the exception message.
    ''' </summary>
    Sub insSaldarSinComplemento()
        Dim respuesta As String = String.Empty
        Dim success As Boolean = True
        Try

            Dim facturaid As String = Request.Params("facturaid").Trim
            Dim motivoId As String = Request.Params("motivoId").Trim
            ' Slashes are stripped from both dates, so yyyy/MM/dd arrives as yyyyMMdd. fecSaldada
            ' is then passed as an Integer through CInt, while fecAplicada stays text.
            Dim fecSaldada As String = Request.Params("fecSaldada").Trim.Replace("/", "")
            Dim fecAplicada As String = Request.Params("fecAplicada").Trim.Replace("/", "")
            Dim Comentario As String = Request.Params("Comentario").Trim
            Dim Monto As String = Request.Params("Monto").Trim
            Dim Usuario As String = Request.Params("Usuario").Trim
            If DataAccess.insSaldarSinComplemento(facturaid, motivoId, CInt(fecSaldada), fecAplicada, Comentario, Monto, Usuario) Then
                respuesta = "{ success:true, msg:'Guardado Correctamente'}"
            Else
                success = False
                ' The client sees only a generic message. The DataAccess error detail goes to log,
                ' whose Clase, MetodoFuncion and Error are set before LogTxt is called.
                respuesta = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
                log.Clase = "DataAccess"
                log.MetodoFuncion = "insSaldarSinComplemento"
                log.Error = DataAccess._daError
                log.LogTxt()
            End If
        Catch ex As Exception
            respuesta = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            log.Clase = "remote"
            log.MetodoFuncion = "insSaldarSinComplemento"
            log.Error = ex.Message.Replace("'", "")
            log.LogTxt()
        End Try
        Response.ContentType = "text/html"
        Response.Write(respuesta)
        Response.End()
    End Sub

    ''' <summary>
    ''' Checks the two app settings that name which extra field holds payment status and which holds
    ''' the payment id. Both keys must exist, their lowercased values must be among extra1 to
    ''' extra50, and they must differ. respuesta receives a plain sentence for the first rule that
    ''' fails, and the caller wraps it in its reply. For example, Extra7 passes as extra7, while
    ''' extra0, extra51 and extra07 fail.
    ''' </summary>
    Public Function ValidainfoDatosExtra(ByRef respuesta As String) As Boolean
        Dim CadEstatus As String
        Dim CadPago As String


        Dim lista As New List(Of String) From {
            "ExtraEstatusPago",
            "ExtraIdPago"
         }
        For Each etiqueta As String In lista
            If (ConfigurationManager.AppSettings(etiqueta) Is Nothing) Then
                respuesta = "La Etiqueta (" + etiqueta + ") no se encunetra en el Archivo de Configuracion."
                Return False
            End If
        Next
        ' Lowercasing makes the match case-insensitive against the lowercase names built below.
        CadEstatus = ConfigurationManager.AppSettings("ExtraEstatusPago").ToLower()
        CadPago = ConfigurationManager.AppSettings("ExtraIdPago").ToLower()

        Dim ListaValidacion As New List(Of String)

        For i = 1 To 50 Step 1
            ListaValidacion.Add("extra" + i.ToString)
        Next
        If Not ListaValidacion.Contains(CadEstatus) Then
            respuesta = "El valor Asignado a ExtraEstatusPago en el Archivo de Configuracion No es Valido"
            Return False
        End If
        If Not ListaValidacion.Contains(CadPago) Then
            respuesta = "El valor Asignado a ExtraIdPago en el Archivo de Configuracion No es Valido"
            Return False
        End If
        If CadEstatus.Equals(CadPago) Then
            respuesta = "El valor Asignado a ExtraEstatusPago en el Archivo de Configuracion no puede ser igual a ExtraIdPago"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' For the emitter and then the receiver, fetches that RFC from invoice facturaid with getRFC,
    ''' then looks it up in the matching catalog with DataAccess.RevisaRFC. It stops at the first
    ''' failure and leaves in respuesta a complete reply literal that the caller writes as is. True
    ''' means both RFCs were found.
    ''' </summary>
    Public Function RevisaRFC(ByVal facturaid As String, ByRef respuesta As String) As Boolean
        Dim ListaRes As New DataTable
        Dim ListaRFC() As String = {"emisor", "receptor"}
        Dim RFCValor As String = String.Empty
        For Each Itm As String In ListaRFC
            ' ListaRes is reused for both lookups; Clear drops its rows so an earlier result
            ' cannot be read as the current one.
            ListaRes.Clear()
            If Me.DataAccess.getRFC(Itm, facturaid, ListaRes) Then
                If ListaRes.Rows.Count > 0 Then
                    ' The RFC is taken from the first column of the first row returned.
                    RFCValor = ListaRes.Rows(0)(0).ToString
                    ListaRes.Clear()
                Else
                    respuesta = "{ success:false,msg:'Hubo un problema al obtener el RFC " & Itm & " de esta Factura, favor de contactar al equipo de Soporte'}"
                    Return False
                End If
            Else
                respuesta = "{ success:false,msg:'Hubo un problema al obtener el RFC " & Itm & " de esta Factura, favor de contactar al equipo de Soporte'}"
                Return False
            End If
            If (Me.DataAccess.RevisaRFC(Itm, RFCValor, ListaRes)) Then
                ' A lookup that succeeds but returns no rows means the RFC is absent from the
                ' catalog. This is reported differently from a failed lookup.
                If ListaRes.Rows.Count <= 0 Then
                    Select Case Itm
                        Case "receptor" : respuesta = "{ success:false,msg:'El RFC " & Itm & " (" & RFCValor & ") de la Factura no se encuentra en el Catalogo de Clientes'}"
                        Case "emisor" : respuesta = "{ success:false,msg:'El RFC " & Itm & " (" & RFCValor & ") de la Factura no se encuentra en el Catalogo de Emisores'}"
                    End Select
                    Return False
                End If
            Else
                Select Case Itm
                    Case "receptor" : respuesta = "{ success:false,msg:'Hubo un problema al obtener el RFC (" & RFCValor & ") del Catalogo de Clientes, favor de contactar al equipo de Soporte'}"
                    Case "emisor" : respuesta = "{ success:false,msg:'Hubo un problema al obtener el RFC (" & RFCValor & ") del Catalogo de Emisores, favor de contactar al equipo de Soporte'}"
                End Select
                Return False
            End If
        Next
        Return True
    End Function
End Class
