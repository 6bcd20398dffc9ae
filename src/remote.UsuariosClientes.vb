Imports System.Data.SqlClient
Imports cfdiWebFenbevia.Catalogos
Imports cfdiWebFenbevia.ReporteDevoluciones
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports encrypt.encryption
Imports System.Net.Mail
Imports Clases
Imports System.Text
Imports SerializacionCfdi33
Imports SerializacionCfdi33.Comprobante33
Imports cfdiWebFenbevia.SerializacionPagos10
Imports SpreadsheetGear
Imports Newtonsoft.Json

Partial Public Class remote
    Inherits System.Web.UI.Page

    'componentes de Acceso a datos

    Public Sub loadUsuarios()

        'Inicia
        Dim dt As New DataTable

        'Carga de informacion
        If DataAccess.getUsuarios(dt) Then

            'Genera el reader
            Dim sw As New StringWriter
            ' Builds the reply in memory with a Jayrock writer over a StringWriter. The Using
            ' block closes the writer before sw is read below. The reply is an object whose
            ' totalCount is a string and whose data is an array of user objects; the other list
            ' methods in this class build the same shape. If getUsuarios returns False, nothing is
            ' written here and Response.End is not reached.
            Using jsonW As New Jayrock.Json.JsonTextWriter(sw)
                '
                'Inserta registros
                With jsonW
                    .WriteStartObject()
                    '
                    'Total de registros
                    .WriteMember("totalCount")
                    ' totalCount is written as JSON text, not as a number, so three rows give "3".
                    .WriteString(dt.Rows.Count.ToString())
                    '
                    '
                    'Partidas
                    .WriteMember("data")
                    .WriteStartArray()
                    '
                    If dt.Rows.Count > 0 Then
                        For Each rsU As DataRow In dt.Rows
                            'Inserta el elemento
                            .WriteStartObject()
                            '
                            .WriteMember("usrId")
                            ' WriteNumber receives the trimmed text of 401id, so that column must
                            ' render as a valid number. The other 401 columns are trimmed to
                            ' remove padding before they are sent.
                            .WriteNumber(rsU("401id").ToString().Trim())
                            '
                            .WriteMember("usrUsuario")
                            .WriteString(rsU("401usuario").ToString().Trim())
                            '
                            .WriteMember("usrNombre")
                            .WriteString(rsU("401nombre").ToString().Trim())
                            '
                            .WriteMember("usrCorreo")
                            .WriteString(rsU("401correo").ToString().Trim())
                            '
                            'Cierra el elemento
                            .WriteEndObject()
                        Next
                    End If
                    '

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
            '
            'Escribe
            Response.ContentType = "text/html"
            ' Response.End stops the page after this write, so nothing from the rest of the page
            ' lifecycle is added after the JSON text.
            Response.Write(sw.ToString)
            Dim msg As String = sw.ToString
            'Termina
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Returns one user's profile, looked up by the usuario request value, as a JavaScript object
    ''' literal with unquoted keys and single-quoted values. A query that succeeds but returns no
    ''' rows leaves sbMsg empty, so the body is empty. Only a False from getUsuario produces the 'No
    ''' se encontraron datos' reply.
    ''' </summary>
    Public Sub getUsuario()

        'Recibe parametros
        Dim usuario As String = Request.Params("usuario").Trim()

        'Inicia
        Dim msg As String = String.Empty
        Dim sbMsg As New StringBuilder

        'Obtiene información del usuario
        Dim dt As New DataTable

        'Consulta de usuario
        If DataAccess.getUsuario(usuario, dt) Then
            If dt.Rows.Count > 0 Then
                sbMsg.Append("{ success:true, msg:'Correcto', ")
                ' JavaScriptStringEncode escapes quotes, backslashes and control characters. An
                ' apostrophe inside a name therefore cannot close the surrounding single-quoted
                ' value early. Each field is read from the first row only.
                sbMsg.Append("usrUsuario:'" + HttpUtility.JavaScriptStringEncode(dt.Rows(0)("usrUsuario").ToString()) + "', ")
                sbMsg.Append("usrNombre:'" + HttpUtility.JavaScriptStringEncode(dt.Rows(0)("usrNombre").ToString()) + "', ")
                sbMsg.Append("usrCorreo:'" + HttpUtility.JavaScriptStringEncode(dt.Rows(0)("usrCorreo").ToString()) + "', ")
                sbMsg.Append("usrCc:'" + HttpUtility.JavaScriptStringEncode(dt.Rows(0)("usrCc").ToString()) + "', ")
                sbMsg.Append("usrCco:'" + HttpUtility.JavaScriptStringEncode(dt.Rows(0)("usrCco").ToString()) + "', ")
                sbMsg.Append("usrRfc:'" + HttpUtility.JavaScriptStringEncode(dt.Rows(0)("usrRfc").ToString()) + "', ")
                ' The last member has no trailing comma, which keeps the literal well formed
                ' before the closing brace.
                sbMsg.Append("usrRfc2:'" + HttpUtility.JavaScriptStringEncode(dt.Rows(0)("usrRfc2").ToString()) + "' ")
                sbMsg.Append("}")
            End If
            msg = sbMsg.ToString

            'Escribe
            Response.ContentType = "text/html"
            Response.Write(sbMsg.ToString)

            'Finaliza
            Response.End()
        Else

            msg = "{ success:false, msg:'No se encontraron datos'}"

            'Escribe
            Response.ContentType = "text/html"
            Response.Write(msg)

            'Finaliza
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Creates a user from form fields. The password must match its confirmation exactly, after
    ''' both are trimmed. The receiver RFC decides whether the tax id is kept, and the permiso code
    ''' decides which role flag is set. The reply is a success or failure literal in the same format
    ''' as the other write methods.
    ''' </summary>
    Public Sub insUsuario()

        'Recibe parametros
        Dim usuario As String = Request.Params("usrName").Trim()
        Dim nombre As String = Request.Params("usrNombre").Trim()
        Dim pass As String = Request.Params("usrPass").Trim()
        Dim passRC As String = Request.Params("usrPassConf").Trim()
        Dim correo As String = Request.Params("usrCorreo").Trim()
        Dim rfc As String = Request.Params("usrFRFC").Trim()
        Dim rfcR As String = Request.Params("usrFRFCR").Trim()
        Dim permiso As String = Request.Params("usrPermiso").Trim()
        Dim taxId As String = Request.Params("usrTaxId").Trim()

        ' The tax id is kept only when the receiver RFC is exactly XEXX010101000. For any other
        ' value, including an empty one, it is blanked before saving, so this method stores a tax
        ' id only together with that RFC.
        If Not String.Equals(rfcR, "XEXX010101000") Then
            taxId = String.Empty
        End If

        'Variables
        Dim adm As Boolean = False
        Dim clnt As Boolean = False
        Dim cxc As Boolean = False

        ' permiso sets at most one flag: "1" sets adm, "2" sets clnt and "3" sets cxc. Any other
        ' value, including an empty one, leaves all three False, and the user is saved with no
        ' role flag.
        Select Case permiso
            Case "1"
                adm = True
            Case "2"
                clnt = True
            Case "3"
                cxc = True
        End Select

        'Inicia
        Dim msg As String = String.Empty

        'Inserta usuario
        If String.Equals(pass, passRC) Then
            ' The password is stored with encryption.Encrypt, using the same fixed arguments that
            ' updPassword passes to Decrypt. If these arguments change here but not there (or the
            ' reverse), existing passwords can no longer be matched in updPassword.
            pass = encryption.Encrypt(pass, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)

            ' Argument order matters. insUsuario takes the flags as adm, clnt, cxc, while
            ' updatePermisos in updPermisos takes them as adm, cxc, clnt.
            If DataAccess.insUsuario(usuario, nombre, pass, correo, rfc, rfcR, adm, clnt, cxc, taxId) Then
                msg = "{ success:true, msg:'Usuario actualizado correctamente'}"

            Else
                ' The data-layer error text goes inside a single-quoted value, so apostrophes are
                ' removed and line breaks stripped. vbCr is removed first, which turns each vbCrLf
                ' into a bare line feed that the Chr(10) replace then removes. For example,
                ' "Duplicate 'x'" + vbCrLf + "row" becomes "Duplicate xrow".
                msg = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + "'}"
            End If
        Else
            ' The mismatch check comes before encryption and the insert, so a rejected request
            ' never reaches the database.
            msg = "{ success:false, msg:'El password capturado no coincide con su confirmación.'}"
        End If

        'Responde
        Response.ContentType = "text/html"
        ' Every branch reaches this single reply. The body is a JavaScript-style literal, sent
        ' with a text/html content type.
        Response.Write(msg)
        Response.End()

    End Sub

    ''' <summary>
    ''' Updates the user name, display name and email of the row identified by id. Only these four
    ''' values reach DataAccess.updUsuario. Passwords and role flags change through updPassword and
    ''' updPermisos.
    ''' </summary>
    Public Sub updUsuario()

        'Recibe parametros
        Dim id As String = Request.Params("id").Trim()
        Dim usuario As String = Request.Params("usuario").Trim()
        Dim nombre As String = Request.Params("nombre").Trim()
        Dim correo As String = Request.Params("correo").Trim()

        'Inicia
        Dim msg As String = String.Empty

        'Actualiza usuario
        If DataAccess.updUsuario(id, usuario, nombre, correo) Then
            msg = "{ success:true, msg:'Usuario actualizado correctamente'}"

        Else
            ' _daError is cleaned of apostrophes and line breaks the same way as in insUsuario.
            msg = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + "'}"

        End If

        'Responde
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()

    End Sub

    ''' <summary>
    ''' Deletes the user whose id arrives as usrId. The id is passed to delUsuario as text, trimmed
    ''' but not converted to a number.
    ''' </summary>
    Public Sub delUsuario()

        'Recibe parámetros
        Dim usrId As String = Request.Params("usrId").Trim()

        'Inicia
        Dim msg As String = String.Empty

        If DataAccess.delUsuario(usrId) Then
            msg = "{ success:true, msg:'Usuario eliminado correctamente'}"

        Else
            msg = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + "'}"
        End If

        'Responde
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()

    End Sub

    ''' <summary>
    ''' Changes a password after checking the current one. The stored password for usuario is
    ''' decrypted and compared with passOrig. Only on a match is the new value encrypted and saved,
    ''' and then a notice is mailed to correo. The update uses usrId from the fetched row, so the
    ''' account changed is the one named by usuario.
    ''' </summary>
    Public Sub updPassword()

        'Recibe parametros
        Dim id As String = Request.Params("id").Trim()
        Dim usuario As String = Request.Params("usuario").Trim()
        Dim nombre As String = Request.Params("nombre").Trim()
        Dim correo As String = Request.Params("correo").Trim()
        Dim passOrig As String = Request.Params("passOrig").Trim()
        Dim pass As String = Request.Params("pass").Trim()

        'Inicia
        Dim msg As String = String.Empty

        'Genera la tabla
        Dim dtPass As New DataTable

        ' A failed query and a query with no rows end in the same 'No se pudo recuperar' reply.
        If DataAccess.getUsuario(usuario, dtPass) Then
            If dtPass.Rows.Count > 0 Then
                ' Decrypt must get the same passphrase, salt, hash name, iteration count, IV and
                ' key size that Encrypt uses, both in insUsuario and further down in this method.
                ' The comparison with passOrig is exact and case-sensitive, and both sides are
                ' trimmed.
                Dim passD As String = Decrypt(dtPass.Rows(0)("401password").ToString().Trim(), "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)

                ' If the passwords do not match, nothing is encrypted, saved or mailed.
                If String.Equals(passD, passOrig) Then
                    'Genera el cuerpo del correo
                    Dim sb As New System.Text.StringBuilder
                    ' The mail body is built before the update but sent only after the update
                    ' succeeds. Names are HTML-encoded so markup in them is shown as text, and the
                    ' new password appears only as asterisks.
                    sb.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
                    sb.Append("<tr><td><b>El password del usuario " + HttpUtility.HtmlEncode(nombre) + " a sido cambiado</b></td></tr>")
                    sb.Append("</table>")
                    sb.Append("<br />")
                    sb.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
                    ' The timestamp is the server's local time, formatted as yyyy/MM/dd HH:mm:ss.
                    sb.Append("<tr><td width='150'><b>Fecha</b></td><td>" + Date.Now.ToString("yyyy/MM/dd HH:mm:ss") + "</td></tr>")
                    sb.Append("<tr><td width='150'><b>Nombre</b></td><td>" + HttpUtility.HtmlEncode(nombre) + "</td></tr>")
                    sb.Append("<tr><td width='150'><b>Usuario</b></td><td>" + HttpUtility.HtmlEncode(usuario) + "</td></tr>")
                    sb.Append("<tr><td width='150'><b>Nuevo Password</b></td><td>********</td></tr>")
                    sb.Append("</table>")

                    'Encripta
                    pass = encryption.Encrypt(pass, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)

                    If DataAccess.updPassword(dtPass.Rows(0)("usrId").ToString(), pass) Then
                        msg = "{ success:true, msg:'Usuario actualizado correctamente'}"

                        ' A mail failure does not undo the password change. The reply stays
                        ' success:true and only adds a note that the mail could not be delivered.
                        ' The session value usrRfc2 is passed as the first argument to
                        ' Mail.sendMail.
                        If Not (Mail.sendMail(Session("usrRfc2"), sb.ToString(), "CFDI Manager Cóbrame - Cambio de contraseña", correo, "", "", False)) Then
                            msg = "{ success:true, msg:'Usuario actualizado correctamente.<br>No se pudo entregar el correo.<br>'}"
                        End If
                    Else
                        msg = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + "'}"
                    End If
                Else
                    msg = "{ success:false, msg:'El password actual capturado no coincide con el password guardado en base de datos.<br> Favor de validar.'}"
                End If
            Else
                msg = "{ success:false, msg:'No se pudo recuperar la información del usuario.'}"
            End If
        Else
            msg = "{ success:false, msg:'No se pudo recuperar la información del usuario.'}"
        End If

        'Responde
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub

    ''' <summary>
    ''' Always returns an empty data array with totalCount "0" and does not touch the database. The
    ''' shape matches loadRfcE2, so the client reads both the same way.
    ''' </summary>
    Public Sub loadRfcE1()

        'Inicia
        Dim sw As New StringWriter
        Using jsonW As New Jayrock.Json.JsonTextWriter(sw)
            '
            'Inserta registros
            With jsonW
                .WriteStartObject()
                '
                'Total de registros
                .WriteMember("totalCount")
                .WriteString("0")
                '
                '
                'Partidas
                .WriteMember("data")
                .WriteStartArray()

                .WriteEndArray()
                .WriteEndObject()
            End With
        End Using
        '
        'Escribe
        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        'Termina
        Response.End()
    End Sub

    ''' <summary>
    ''' Lists one user's RFCs, identified by id, from the comma-separated usrRfc column of the first
    ''' row. totalCount counts table rows, not list entries. A single user with three RFCs therefore
    ''' gives totalCount "1" and three data items.
    ''' </summary>
    Public Sub loadRfcE2()

        'Recibe parámetros
        Dim id As String = Request.Params("id").Trim()

        'Inicia
        Dim dt As New DataTable

        'Carga de informacion
        If DataAccess.getUsuarioFiltroRfc(id, dt) Then

            'Genera el reader
            Dim sw As New StringWriter
            Using jsonW As New Jayrock.Json.JsonTextWriter(sw)
                '
                'Inserta registros
                With jsonW
                    .WriteStartObject()
                    '
                    'Total de registros
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    '
                    '
                    'Partidas
                    .WriteMember("data")
                    .WriteStartArray()
                    '
                    If dt.Rows.Count > 0 Then
                        ' Trace for "A, ,B": Trim and Split(",") give "A", " " and "B". The blank
                        ' middle piece fails the check below, so two items are written. The column
                        ' is split again on every pass, and each split gives the same pieces.
                        For i As Integer = 0 To dt.Rows(0)("usrRfc").ToString().Trim().Split(",").Length - 1
                            If Not dt.Rows(0)("usrRfc").ToString().Trim().Split(",")(i).Trim.Equals(String.Empty) Then
                                'Inserta el elemento
                                .WriteStartObject()
                                '
                                .WriteMember("usrRfc")
                                ' The piece is written as split, without the inner Trim used in
                                ' the check. So "A, B" sends " B" with its leading space.
                                .WriteString(dt.Rows(0)("usrRfc").ToString().Trim().Split(",")(i))
                                '
                                'Cierra el elemento
                                .WriteEndObject()
                            End If
                        Next
                    End If
                    '

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
            '
            'Escribe
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Dim msg As String = sw.ToString
            'Termina
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Same fixed empty reply as loadRfcE1: totalCount "0", an empty data array, and no database
    ''' access.
    ''' </summary>
    Public Sub loadRfcR1()
        'Inicia
        Dim sw As New StringWriter
        Using jsonW As New Jayrock.Json.JsonTextWriter(sw)
            '
            'Inserta registros
            With jsonW
                .WriteStartObject()
                '
                'Total de registros
                .WriteMember("totalCount")
                .WriteString("0")
                '
                '
                'Partidas
                .WriteMember("data")
                .WriteStartArray()

                .WriteEndArray()
                .WriteEndObject()
            End With
        End Using
        '
        'Escribe
        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        'Termina
        Response.End()
    End Sub

    ''' <summary>
    ''' Works like loadRfcE2, but reads the usrRfc2 column through getUsuarioFiltroRfc2. Items are
    ''' still named usrRfc, which matches the output of loadRfcE2.
    ''' </summary>
    Public Sub loadRfcR2()

        'Recibe parámetros
        Dim id As String = Request.Params("id").Trim()

        'Inicia
        Dim dt As New DataTable

        'Carga de informacion
        If DataAccess.getUsuarioFiltroRfc2(id, dt) Then

            'Genera el reader
            Dim sw As New StringWriter
            Using jsonW As New Jayrock.Json.JsonTextWriter(sw)
                '
                'Inserta registros
                With jsonW
                    .WriteStartObject()
                    '
                    'Total de registros
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    '
                    '
                    'Partidas
                    .WriteMember("data")
                    .WriteStartArray()
                    '
                    If dt.Rows.Count > 0 Then
                        ' The split, blank-skipping and totalCount rules are the same as in
                        ' loadRfcE2. Pieces are written untrimmed.
                        For i As Integer = 0 To dt.Rows(0)("usrRfc2").ToString().Trim().Split(",").Length - 1
                            If Not dt.Rows(0)("usrRfc2").ToString().Trim().Split(",")(i).Trim.Equals(String.Empty) Then
                                'Inserta el elemento
                                .WriteStartObject()
                                '
                                .WriteMember("usrRfc")
                                .WriteString(dt.Rows(0)("usrRfc2").ToString().Trim().Split(",")(i))
                                '
                                'Cierra el elemento
                                .WriteEndObject()
                            End If
                        Next
                    End If
                    '

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
            '
            'Escribe
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Dim msg As String = sw.ToString
            'Termina
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Returns the role flags, RFC assignments and tax id for usuario. Unlike getUsuario, these
    ''' values are not JavaScript-encoded: the RFC and tax id text is placed inside single quotes
    ''' exactly as read.
    ''' </summary>
    Public Sub getPermisos()

        'Recibe parametros
        Dim usuario As String = Request.Params("usuario").Trim()

        'Inicia
        Dim msg As String = String.Empty
        Dim sbMsg As New StringBuilder

        'Obtiene información del usuario
        Dim dt As New DataTable

        'Consulta de usuario
        If DataAccess.getPermisos(usuario, dt) Then
            If dt.Rows.Count > 0 Then
                sbMsg.Append("{ success:true, msg:'Correcto', ")
                ' Boolean columns render as "True" or "False" through ToString. ToLower turns them
                ' into the bare literals true and false, so the client gets real booleans rather
                ' than strings.
                sbMsg.Append("usrAdmin:" + dt.Rows(0)("401administrador").ToString().Trim().ToLower() + ", ")
                sbMsg.Append("usrCuentas:" + dt.Rows(0)("401cuentasporcobrar").ToString().Trim().ToLower() + ", ")
                sbMsg.Append("usrCliente:" + dt.Rows(0)("401cliente").ToString().Trim().ToLower() + ", ")
                ' The RFC columns are written as single text values, not split into lists. The
                ' loadRfc methods do the splitting.
                sbMsg.Append("usrRfcE: '" + dt.Rows(0)("401rfcE").ToString().Trim() + "' , ")
                sbMsg.Append("usrRfcR: '" + dt.Rows(0)("401rfcR").ToString().Trim() + "' , ")
                sbMsg.Append("usrTaxId: '" + dt.Rows(0)("401taxId").ToString().Trim() + "' ")
                sbMsg.Append("}")
            End If

            'Escribe
            Response.Write(sbMsg.ToString)
            Response.ContentType = "text/html"

            'Finaliza
            Response.End()
        Else

            msg = "{ success:false, msg:'No se encontraron datos'}"

            'Escribe
            Response.ContentType = "text/html"
            Response.Write(msg)

            'Finaliza
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Updates the role flags, emitter and receiver RFCs and tax id of usrId. The rules are the
    ''' same as in insUsuario: the tax id is kept only for XEXX010101000, and at most one role is
    ''' chosen by permiso.
    ''' </summary>
    Public Sub updPermisos()

        'Recibe parametros
        Dim id As String = Request.Params("usrId").Trim()
        Dim rfc As String = Request.Params("usrRfcE").Trim()
        Dim rfcR As String = Request.Params("usrRfcR").Trim()
        Dim permiso As String = Request.Params("usrPermiso").Trim()
        Dim taxId As String = Request.Params("usrTaxId").Trim()

        'Variables
        Dim adm As Boolean = False
        Dim clnt As Boolean = False
        Dim cxc As Boolean = False

        If Not String.Equals(rfcR, "XEXX010101000") Then
            taxId = String.Empty
        End If

        ' The mapping is the same as in insUsuario. Note that updatePermisos below receives the
        ' flags in the order adm, cxc, clnt.
        Select Case permiso
            Case "1"
                adm = True
            Case "2"
                clnt = True
            Case "3"
                cxc = True
        End Select

        'Inicia
        Dim msg As String = String.Empty

        'Actualiza usuario
        If DataAccess.updatePermisos(id, adm, cxc, clnt, rfc, rfcR, taxId) Then
            msg = "{ success:true, msg:'Usuario actualizado correctamente'}"
        Else
            msg = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + "'}"

        End If

        'Responde
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()

    End Sub

    ''' <summary>
    ''' Lists the clients for the session's usrRfc and usrRfc2, ordered by the grid's sort and dir
    ''' request values. Both values are trimmed and passed to loadClientes without further checks.
    ''' Each row becomes one object with upper-case member names.
    ''' </summary>
    Public Sub loadClientes()

        Dim direction As String = String.Empty
        Dim sort As String = String.Empty
        Dim dt As New DataTable

        sort = Request.Params.Item("sort").Trim
        direction = Request.Params.Item("dir").Trim

        ' If loadClientes returns False, nothing is written and the request continues without a
        ' reply body from this method.
        If DataAccess.loadClientes(Session("usrRfc").ToString().Trim, Session("usrRfc2").ToString().Trim, sort, direction, dt) Then

            Dim sw As New System.IO.StringWriter
            'Genera el reader
            Using jsonW As New Jayrock.Json.JsonTextWriter(sw)
                '
                'Inserta registros
                With jsonW
                    .WriteStartObject()
                    '
                    'Total de registros
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString())
                    '
                    '
                    'Partidas
                    .WriteMember("data")
                    .WriteStartArray()
                    '
                    If dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            'Inserta el elemento
                            .WriteStartObject()
                            '
                            .WriteMember("ID")
                            ' ID is written as a number from the trimmed 101clienteId text. Every
                            ' other member, including credit days, alert start, periodicity and
                            ' the envio flag, is written as a string.
                            .WriteNumber(dr("101clienteId").ToString().Trim())
                            '
                            .WriteMember("RFC")
                            .WriteString(dr("101rfc").ToString().Trim())

                            .WriteMember("TAXID")
                            .WriteString(dr("101taxId").ToString().Trim())

                            .WriteMember("NOMBRE")
                            .WriteString(dr("101nombre").ToString().Trim())
                            '
                            .WriteMember("CORREO")
                            .WriteString(dr("101correo").ToString().Trim())

                            .WriteMember("CREDITODIAS")
                            .WriteString(dr("101creditoDias").ToString().Trim())

                            .WriteMember("INICIOALERTAS")
                            .WriteString(dr("101inicioAlertas").ToString().Trim())

                            .WriteMember("PERIODICIDAD")
                            .WriteString(dr("101periodicidad").ToString().Trim())

                            .WriteMember("CORREOCONTACTO")
                            .WriteString(dr("101correoContacto").ToString().Trim())

                            .WriteMember("TELEFONO")
                            .WriteString(dr("101telefonoContacto").ToString().Trim())

                            .WriteMember("ENVIOCORREO")
                            .WriteString(dr("101envioCorreo").ToString().Trim())

                            .WriteMember("CORREOCOPIA")
                            .WriteString(dr("101correoContacto").ToString().Trim())
                            '
                            'Cierra el elemento
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
            '
            'Escribe
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Dim msg As String = sw.ToString
            'Termina
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Adds a client under the session's usrRfc. The banks JSON is converted to XML, and the tax id
    ''' is blanked unless the RFC is XEXX010101000. The insert runs only when buscaCliente returns
    ''' True; otherwise the text buscaCliente leaves in msgV becomes the error reply.
    ''' </summary>
    Public Sub insCliente()

        'Declara variables
        Dim lresp As Boolean = False
        Dim rfc As String = Request.Params("rfc").Trim
        Dim nombre As String = Request.Params("Nombre").Trim
        Dim correo As String = Request.Params("Correo").Trim
        Dim inc As String = Request.Params("Inicio").Trim
        Dim credito As String = Request.Params("Credito").Trim
        Dim per As String = Request.Params("Periodicidad").Trim
        Dim corrC As String = Request.Params("CorreoC").Trim
        Dim tel As String = Request.Params("Telefono").Trim
        ' JsonConvert.DeserializeXmlNode turns the jsonClienteBancos JSON into an XmlDocument with
        ' a BANCOS root element, and its OuterXml string is passed to insClientes. Malformed JSON
        ' throws here, before any RFC check is made.
        Dim xmlClienteBancos As String = JsonConvert.DeserializeXmlNode(Request.Params("jsonClienteBancos").Trim, "BANCOS").OuterXml
        Dim envio As String = Request.Params("Envio").Trim
        Dim taxId As String = Request.Params("TaxId").Trim
        Dim msg As String = String.Empty
        Dim msgV As String = String.Empty

        ' The tax id is cleared before buscaCliente is called, so the lookup and the insert see
        ' the same value.
        If Not String.Equals(rfc, "XEXX010101000") Then
            taxId = String.Empty
        End If

        'Indica que hay Rfc Existente
        If buscaCliente(Session("usrRfc").ToString(), rfc, taxId, msgV) Then lresp = True

        ' lresp is True only when buscaCliente returned True.
        If (lresp = True) Then
            'Realiza el insert
            If DataAccess.insClientes(rfc, nombre, correo, inc, credito, per, corrC, tel, envio, Session("usrRfc").ToString().Trim(), xmlClienteBancos, taxId) Then
                msg = "{ success:true, msg:'Usuario actualizado correctamente'}"
            Else
                msg = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + "'}"
            End If
        Else
            ' msgV gets the same apostrophe and line-break stripping as _daError. A fixed "Favor
            ' de revisar" prompt follows after two HTML line breaks.
            msg = "{ success:false, msg:'" + msgV.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + ".<br><br>Favor de revisar '}"
        End If

        'Responde
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub

    ''' <summary>
    ''' Deletes a client by id. The trimmed text was converted to Integer when it was assigned, so a
    ''' non-numeric id throws before delCliente is called.
    ''' </summary>
    Public Sub delCliente()

        'Recibe parámetros
        Dim id As Integer = Request.Params("id").Trim()

        'Inicia
        Dim msg As String = String.Empty

        If DataAccess.delCliente(id) Then
            msg = "{ success:true, msg:'Cliente eliminado correctamente'}"

        Else
            ' _daError is cleaned the same way as in the user methods so it fits inside the
            ' single-quoted msg value.
            msg = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + "'}"
        End If

        'Responde
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()

    End Sub

    ''' <summary>
    ''' Updates a client, converting values implicitly on assignment. id becomes an Integer and
    ''' envio a Boolean. inicio and periodicidad become Integers only when present, and are 0
    ''' otherwise. credito is passed as received, without trimming. The banks JSON and tax-id rule
    ''' work as in insCliente.
    ''' </summary>
    Public Sub updCliente()

        'Recibe parametros
        Dim clienteId As Integer = Request.Params("id").Trim
        Dim rfc As String = Request.Params("rfc").Trim
        Dim nombre As String = Request.Params("nombre").Trim
        Dim correo As String = Request.Params("correo").Trim
        Dim credito As String = Request.Params("credito")
        Dim inicio As Integer = 0
        Dim periodicidad As Integer = 0
        ' The banks JSON is converted before any other field is checked, so malformed JSON throws
        ' before the update.
        Dim xmlClienteBancos As String = JsonConvert.DeserializeXmlNode(Request.Params("jsonClienteBancos").Trim, "BANCOS").OuterXml
        Dim envio As Boolean
        Dim telefono As String
        Dim correoContacto As String
        Dim msg As String = String.Empty
        Dim taxId As String


        ' A missing or empty inicio leaves 0, while "15" becomes 15. periodicidad follows the same
        ' rule on the next line.
        If Not String.IsNullOrEmpty(Request.Params("inicio")) Then inicio = Request.Params("inicio")
        If Not String.IsNullOrEmpty(Request.Params("periodicidad")) Then periodicidad = Request.Params("periodicidad")

        ' String-to-Boolean conversion accepts "True" or "False" in any letter case, and numeric
        ' text such as "1" (True) or "0" (False). Other text throws InvalidCastException.
        envio = Request.Params("envio").Trim
        correoContacto = Request.Params("correoC").Trim
        telefono = Request.Params("telefono").Trim
        taxId = Request.Params("taxId").Trim

        ' As in insCliente, the tax id survives only with the RFC XEXX010101000.
        If Not String.Equals(rfc, "XEXX010101000") Then
            taxId = String.Empty
        End If

        ' updCliente receives the fields in this order: id, rfc, nombre, correo, credito, inicio,
        ' periodicidad, contact email, telephone, envio, banks XML, tax id.
        If DataAccess.updCliente(clienteId, rfc, nombre, correo, credito, inicio, periodicidad, correoContacto, telefono, envio, xmlClienteBancos, taxId) Then
            msg = "{ success:true, msg:'Cliente actualizado correctamente'}"

        Else
            msg = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(vbCr, "").Replace(vbCrLf, "").Replace(Chr(10), "") + "'}"

        End If

        'Responde
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()

    End Sub

End Class
