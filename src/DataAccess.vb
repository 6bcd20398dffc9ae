Imports dataBase
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Each method clears _daError, runs one statement or stored procedure and returns False on
''' failure. Because _daError lives on the instance, one instance shared by concurrent callers
''' can report another call's error.
''' </summary>
Public Class DataAccess

    ''' <summary>
    ''' Empty after a successful call. After a failure it holds the message with single and
    ''' double quotes removed and each CR or LF turned into a space, so the text carries no
    ''' quote or line-break characters.
    ''' </summary>
    Public _daError As String = String.Empty
    ''' <summary>
    ''' Read once, when the instance is created. The field is public, so a caller can point one
    ''' instance at another connection before calling its methods.
    ''' </summary>
    Public _sqlConexion As String = EncriptacionAES.sqlConexion
    ''' <summary>
    ''' One dataBase object is created per DataAccess instance, and every method below runs its
    ''' statement through it. After a False return from SqlExecuteSp, each method copies that
    ''' object's _dbError into _daError before returning, so callers never read db directly.
    ''' </summary>
    Private db As New dataBase.dataBase

    Public Function updatePermisos(ByVal id As String, ByVal usrAdmin As Boolean, ByVal usrCuentas As Boolean, ByVal usrCliente As Boolean, ByVal rfcE As String, ByVal rfcR As String, taxId As String) As Boolean
        ' New SqlParameter(7) allocates eight slots, 0 through 7. Adding a parameter without
        ' raising the bound throws IndexOutOfRangeException, which the Catch below turns into
        ' a False return.
        Dim sqlParameter As SqlParameter() = New SqlParameter(7) {}
        ' This is cleared before the Try, so the reset happens even when building a parameter
        ' throws. A caller that checks _daError after a True return therefore never sees a message
        ' left over from an earlier failed call on this instance.
        _daError = String.Empty

        Try
            ' @opcion selects the branch inside the shared procedure, so the text must match
            ' what sp_Usuarios expects exactly.
            sqlParameter(0) = New SqlParameter("@opcion", "updPermisos")
            ' id is a String here, so the parameter is inferred as nvarchar. Any conversion to the
            ' procedure's own parameter type happens on the server.
            sqlParameter(1) = New SqlParameter("@usrId", id)
            ' The three Boolean flags are inferred as bit, so False and True arrive as 0 and 1.
            sqlParameter(2) = New SqlParameter("@usrAdmin", usrAdmin)
            sqlParameter(3) = New SqlParameter("@usrCuentas", usrCuentas)
            sqlParameter(4) = New SqlParameter("@usrCliente", usrCliente)
            ' rfcE goes to @usrRfc and rfcR goes to @usrRfc2, the same pairing insUsuario uses for
            ' its rfc and rfcR arguments.
            sqlParameter(5) = New SqlParameter("@usrRfc", rfcE)
            sqlParameter(6) = New SqlParameter("@usrRfc2", rfcR)
            sqlParameter(7) = New SqlParameter("@taxId", taxId)


            ' The last argument is 30, the same value updateEstatusSAT uses as its
            ' CommandTimeout.
            If db.SqlExecuteSp(_sqlConexion, "sp_Usuarios", sqlParameter, 30) Then
                ' True is exactly what db.SqlExecuteSp reports. No row count or result set is
                ' examined here.
                Return True
            Else
                ' Example: a message It's "bad" followed by CrLf becomes Its bad with two
                ' trailing spaces, since CR and LF are each replaced by a space. This path
                ' does not trim.
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                ' From here _daError holds the cleaned message. Callers are expected to read it
                ' only after seeing False, since a True return leaves it empty.
                Return False
            End If
        Catch ex As Exception
            ' Failures while building parameters and failures inside the call are reported the
            ' same way, so callers only check the Boolean and _daError.
            _daError = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try
    End Function
    Public Function updUsuario(ByVal id As String, ByVal usuario As String, ByVal nombre As String, ByVal correo As String) As Boolean
        ' There are five slots, 0 through 4: the option and the four values, with the id placed
        ' last at index 4. Unlike updatePermisos, this branch also carries @usuario, so the user
        ' name is sent along with name and mail.
        Dim sqlParameter As SqlParameter() = New SqlParameter(4) {}
        Dim objDt As New DataTable
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "updUsuario")
            sqlParameter(1) = New SqlParameter("@usuario", usuario)
            sqlParameter(2) = New SqlParameter("@usrNombre", nombre)
            sqlParameter(3) = New SqlParameter("@usrCorreo", correo)
            sqlParameter(4) = New SqlParameter("@usrId", id)

            If db.SqlExecuteSp(_sqlConexion, "sp_Usuarios", sqlParameter, 30) Then

                Return True
            Else
                ' The cleaning matches updatePermisos, with no Trim. Leading or trailing
                ' whitespace in the database message survives, and CR and LF each become a space.
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try
    End Function

    Public Function delUsuario(ByVal id As String) As Boolean
        Dim sqlParameter As SqlParameter() = New SqlParameter(1) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "delUsuario")
            sqlParameter(1) = New SqlParameter("@usrId", id)

            If db.SqlExecuteSp(_sqlConexion, "sp_Usuarios", sqlParameter, 30) Then

                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The password is sent exactly as received. This method applies no transformation to it.
    ''' </summary>
    Public Function updPassword(ByVal id As String, ByVal password As String) As Boolean
        ' There are three slots: the option, the id and the password.
        Dim sqlParameter As SqlParameter() = New SqlParameter(2) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "updPassword")
            sqlParameter(1) = New SqlParameter("@usrId", id)
            sqlParameter(2) = New SqlParameter("@usrPass", password)

            If db.SqlExecuteSp(_sqlConexion, "sp_Usuarios", sqlParameter, 30) Then

                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The arguments are untyped, so SqlParameter infers the SQL type from each runtime value.
    ''' A Nothing argument leaves Value null rather than DBNull.Value, and ADO.NET does not send
    ''' a parameter whose Value is null.
    ''' </summary>
    Public Function updEmisor(rfc, razonS, licencia, smtpD, smtpP, mail, mailP, mailA, mailUser, serie, lugarExp, regimen, formato) As Boolean
        ' There are fourteen slots: the option plus the 13 arguments. Unlike insEmisor, this
        ' branch sends no @mailPassword and no @dominio, so those two values are never changed
        ' through this method.
        Dim sqlParameter As SqlParameter() = New SqlParameter(13) {}
        Dim objDt As New DataTable
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "updEmisor")
            sqlParameter(1) = New SqlParameter("@rfc", rfc)
            sqlParameter(2) = New SqlParameter("@nombre", razonS)
            sqlParameter(3) = New SqlParameter("@licencia", licencia)
            sqlParameter(4) = New SqlParameter("@smtp", smtpD)
            ' smtpP is untyped, so the SQL type of @puertoSmtp follows whatever the caller passes.
            ' An Integer goes as int and a String goes as nvarchar.
            sqlParameter(5) = New SqlParameter("@puertoSmtp", smtpP)
            sqlParameter(6) = New SqlParameter("@cuentaSalida", mail)
            sqlParameter(7) = New SqlParameter("@password", mailP)
            ' The same inference applies to mailA: a Boolean arrives as bit, and a String arrives
            ' as nvarchar.
            sqlParameter(8) = New SqlParameter("@autentificacionSsl", mailA)
            sqlParameter(9) = New SqlParameter("@usuario", mailUser)
            sqlParameter(10) = New SqlParameter("@serie", serie)
            sqlParameter(11) = New SqlParameter("@lugarExp", lugarExp)
            sqlParameter(12) = New SqlParameter("@regimenFiscal", regimen)
            sqlParameter(13) = New SqlParameter("@formatoPdf", formato)

            ' sp_Emisores also serves delEmisor and the Ejecuta-based getEmisores, insEmisor,
            ' getLiencia and loadRFCEmisor. Each of these picks its branch by @opcion.
            If db.SqlExecuteSp(_sqlConexion, "sp_Emisores", sqlParameter, 30) Then

                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The issuer is identified by rfc alone.
    ''' </summary>
    Public Function delEmisor(rfc) As Boolean
        ' There are two slots: the option and the issuer rfc.
        Dim sqlParameter As SqlParameter() = New SqlParameter(1) {}
        Dim objDt As New DataTable
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "delEmisor")
            sqlParameter(1) = New SqlParameter("@rfc", rfc)


            If db.SqlExecuteSp(_sqlConexion, "sp_Emisores", sqlParameter, 30) Then

                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' strXMLClienteBancos is passed through as one string parameter. Its content is built by
    ''' the caller and not checked here.
    ''' </summary>
    Public Function insClientes(rfc As String, nombre As String, correo As String, inicio As String, credito As String, periodicidad As String, correoC As String, telefono As String, envio As Boolean, rfcEmisor As String, strXMLClienteBancos As String, taxId As String) As Boolean
        ' There are thirteen slots, 0 through 12, for the option and all twelve arguments.
        Dim sqlParameter As SqlParameter() = New SqlParameter(12) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "insCliente")
            sqlParameter(1) = New SqlParameter("@rfc", rfc)
            sqlParameter(2) = New SqlParameter("@nombre", nombre)
            sqlParameter(3) = New SqlParameter("@correo", correo)
            sqlParameter(4) = New SqlParameter("@inicio", inicio)
            sqlParameter(5) = New SqlParameter("@credito", credito)
            sqlParameter(6) = New SqlParameter("@periodicidad", periodicidad)
            sqlParameter(7) = New SqlParameter("@correoContacto", correoC)
            sqlParameter(8) = New SqlParameter("@telefonoContacto", telefono)
            ' envio is Boolean here, so it is sent as bit. updCliente sends the same @envio as a
            ' String, and the Excel overload sends the Boolean result of row(6) = "1".
            sqlParameter(9) = New SqlParameter("@envio", envio)
            sqlParameter(10) = New SqlParameter("@rfcEmisor", rfcEmisor)
            ' @ClienteBancos carries the caller's text unchanged. The single-row Excel overload of
            ' insClientes instead sends bank fields as separate parameters: @nombreBanco,
            ' @rfcBanco, @cuenta and @clabe.
            sqlParameter(11) = New SqlParameter("@ClienteBancos", strXMLClienteBancos)
            sqlParameter(12) = New SqlParameter("@taxId", taxId)

            If db.SqlExecuteSp(_sqlConexion, "sp_Clientes", sqlParameter, 30) Then
                Return True
            Else
                ' Trim runs before the replacements. For example, Error plus a trailing CrLf
                ' becomes Error with no trailing spaces, unlike the untrimmed paths in the
                ' user methods.
                _daError = db._dbError.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            ' The exception path also trims first, matching the database path of this method.
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Clients are deleted by their integer id, while issuers are deleted by rfc.
    ''' </summary>
    Public Function delCliente(clienteId As Integer) As Boolean
        ' There are two slots. clienteId is Integer, so @clienteId is inferred as int.
        Dim sqlParameter As SqlParameter() = New SqlParameter(1) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "delCliente")
            sqlParameter(1) = New SqlParameter("@clienteId", clienteId)

            If db.SqlExecuteSp(_sqlConexion, "sp_Clientes", sqlParameter, 30) Then
                Return True
            Else
                ' This path trims before the replacements, like insClientes.
                _daError = db._dbError.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The ByRef arguments are only read here. Callers' variables come back with the same
    ''' values they went in with.
    ''' </summary>
    Public Function updCliente(clienteId As Integer, rfc As String, ByRef nombre As String, ByRef correo As String, ByRef credito As String, ByRef inicio As String, ByRef periodicidad As String, ByRef correoC As String, ByRef telefono As String, ByRef envio As String, strXMLClienteBancos As String, taxId As String) As Boolean
        ' There are thirteen slots. The Integer clienteId comes first to identify the client,
        ' followed by the rfc and the fields sent for update.
        Dim sqlParameter As SqlParameter() = New SqlParameter(12) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "updCliente")
            sqlParameter(1) = New SqlParameter("@clienteId", clienteId)
            sqlParameter(2) = New SqlParameter("@rfc", rfc)
            sqlParameter(3) = New SqlParameter("@nombre", nombre)
            sqlParameter(4) = New SqlParameter("@correo", correo)
            sqlParameter(5) = New SqlParameter("@credito", credito)
            sqlParameter(6) = New SqlParameter("@inicio", inicio)
            sqlParameter(7) = New SqlParameter("@periodicidad", periodicidad)
            sqlParameter(8) = New SqlParameter("@correoContacto", correoC)
            sqlParameter(9) = New SqlParameter("@telefonoContacto", telefono)
            sqlParameter(10) = New SqlParameter("@ClienteBancos", strXMLClienteBancos)
            ' envio is a String here, so @envio is inferred as nvarchar. Its text, for example
            ' "True" or "1", is whatever the caller supplies, and sp_Clientes decides how it maps
            ' to the stored value.
            sqlParameter(11) = New SqlParameter("@envio", envio)
            sqlParameter(12) = New SqlParameter("@taxId", taxId)

            If db.SqlExecuteSp(_sqlConexion, "sp_Clientes", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' rfcEmisores is sent as a single string. Any splitting of it into several issuers happens
    ''' in sp_Bancos.
    ''' </summary>
    Public Function insBanco(rfc As String, nombre As String, clabe As String, cuenta As String, swiftID As String, moneda As String, rfcEmisores As String) As Boolean
        ' There are eight slots: the option and the seven arguments.
        Dim sqlParameter As SqlParameter() = New SqlParameter(7) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "insBanco")
            sqlParameter(1) = New SqlParameter("@rfc", rfc)
            sqlParameter(2) = New SqlParameter("@nombre", nombre)
            sqlParameter(3) = New SqlParameter("@clabe", clabe)
            sqlParameter(4) = New SqlParameter("@cuenta", cuenta)
            sqlParameter(5) = New SqlParameter("@swiftID", swiftID)
            sqlParameter(6) = New SqlParameter("@moneda", moneda)
            ' rfcEmisores uses the same parameter name that updBanco sends and that loadBancos
            ' fills from its rfcEmisor argument.
            sqlParameter(7) = New SqlParameter("@rfcEmisores", rfcEmisores)

            If db.SqlExecuteSp(_sqlConexion, "sp_Bancos", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The account row is chosen by bancoId, and every other field is sent for update.
    ''' </summary>
    Public Function updBanco(bancoId As Integer, rfc As String, nombre As String, clabe As String, cuenta As String, moneda As String, swiftId As String, rfcEmisores As String) As Boolean
        ' There are nine slots. The signature lists moneda before swiftId, the reverse of
        ' insBanco, so callers building both calls must follow each method's own argument order.
        Dim sqlParameter As SqlParameter() = New SqlParameter(8) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "updBanco")
            sqlParameter(1) = New SqlParameter("@bancoId", bancoId)
            sqlParameter(2) = New SqlParameter("@rfc", rfc)
            sqlParameter(3) = New SqlParameter("@nombre", nombre)
            sqlParameter(4) = New SqlParameter("@clabe", clabe)
            sqlParameter(5) = New SqlParameter("@cuenta", cuenta)
            sqlParameter(6) = New SqlParameter("@moneda", moneda)
            sqlParameter(7) = New SqlParameter("@swiftId", swiftId)
            sqlParameter(8) = New SqlParameter("@rfcEmisores", rfcEmisores)

            ' sp_Bancos also serves loadBancos, getBanco, delBanco and loadBancoEmisorPago through
            ' Ejecuta.
            If db.SqlExecuteSp(_sqlConexion, "sp_Bancos", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This method runs an inline parameterized UPDATE instead of a stored procedure. It
    ''' declares no return type, so it returns Object holding a Boolean.
    ''' </summary>
    Public Function updateEstatusSAT(id, estatus)
        ' The StringBuilder holds one fixed statement. Values enter only through @estatus and @id,
        ' never by concatenation into the text.
        Dim strSQL As New StringBuilder
        _daError = String.Empty
        Try
            ' This is declared inside the outer Try and set to True only after ExecuteNonQuery
            ' returns. It stays False when Open or ExecuteNonQuery throws a SqlException.
            Dim ejecutado As Boolean = False
            ' The brackets are required because the table and column names begin with digits
            ' and are not regular identifiers. An id that matches no row updates nothing and
            ' raises no error.
            strSQL.Append("UPDATE [dbo].[CO001_Principal] SET  [001estatusSat] = @estatus WHERE [001facturaId] = @id;")
            ' The SqlConnection constructor throws ArgumentException for a malformed connection
            ' string. That is not a SqlException, so it skips the inner Catch and is reported by
            ' the outer one.
            Using cn As New SqlConnection(_sqlConexion)
                Using cmd As New SqlCommand(strSQL.ToString, cn)
                    ' CommandTimeout is in seconds.
                    cmd.CommandTimeout = 30
                    ' A Nothing status is stored as an empty string, not NULL.
                    cmd.Parameters.AddWithValue("@estatus", If(estatus, ""))
                    ' A Nothing id becomes DBNull. With ANSI_NULLS on, the server default, =
                    ' NULL matches no row, so nothing is updated.
                    cmd.Parameters.AddWithValue("@id", If(id, DBNull.Value))
                    ' The inner Try catches only SqlException. Any other exception from Open or
                    ' ExecuteNonQuery, such as InvalidOperationException, passes to the outer
                    ' Catch, which cleans its message the same way and returns False.
                    Try
                        ' The Using blocks close the connection whether Open or
                        ' ExecuteNonQuery throws.
                        cn.Open()
                        ' The row count returned by ExecuteNonQuery is discarded. Zero matched
                        ' rows still set ejecutado to True, and the method returns True.
                        cmd.ExecuteNonQuery()
                        ejecutado = True
                    Catch exSql As SqlException
                        ' There is no Trim here, matching the outer Catch of this method.
                        _daError = exSql.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                        ejecutado = False
                    End Try
                End Using
            End Using
            ' Both branches return a Boolean, which the Object return type boxes. A caller
            ' compiled with Option Strict On must convert the result, for example
            ' CBool(updateEstatusSAT(id, s)).
            If ejecutado Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    Public Function updRechazoPago(pagoId As String, motivoRechazo As String) As Boolean
        Dim sqlParameter As SqlParameter() = New SqlParameter(2) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "updRechazoPago")
            sqlParameter(1) = New SqlParameter("@pagoId", pagoId)
            sqlParameter(2) = New SqlParameter("@comentarios", motivoRechazo)

            ' UpdEstatusPago is also called by updEstatusPago and updEditPago, each with its own
            ' @opcion value.
            If db.SqlExecuteSp(_sqlConexion, "UpdEstatusPago", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' totalNota is Double here, which maps to SQL float, while insFacturasNota passes Decimal.
    ''' importe and fecha go as nvarchar strings, and any conversion to number or date is left
    ''' to sp_insNotas.
    ''' </summary>
    Public Function insNotasFactura(notaId As String, totalNota As Double, facturaId As String, comentario As String, estatusFactura As String, estatusNota As String, importe As String, fecha As String, usuario As String) As Boolean
        _daError = String.Empty
        Try
            ' There are ten slots: the option and the nine arguments.
            Dim sqlParameter As SqlParameter() = New SqlParameter(9) {}
            sqlParameter(0) = New SqlParameter("@opcion", "insNotaFactura")
            sqlParameter(1) = New SqlParameter("@notaId", notaId)
            sqlParameter(2) = New SqlParameter("@totalNota", totalNota)
            sqlParameter(3) = New SqlParameter("@facturaId", facturaId)
            sqlParameter(4) = New SqlParameter("@comentario", comentario)
            ' estatusNota takes slot 5 and estatusFactura takes slot 6, the reverse of the
            ' signature order. Each SqlParameter pairs its own name with its value, so the array
            ' position does not swap the two statuses.
            sqlParameter(5) = New SqlParameter("@estatusNota", estatusNota)
            sqlParameter(6) = New SqlParameter("@estatusFactura", estatusFactura)
            sqlParameter(7) = New SqlParameter("@importe", importe)
            sqlParameter(8) = New SqlParameter("@fechaAplicada", fecha)
            sqlParameter(9) = New SqlParameter("@usuario", usuario)

            If db.SqlExecuteSp(_sqlConexion, "sp_insNotas", sqlParameter, 30) Then
                Return True
            Else
                ' On this path the database message is not trimmed, while the exception message in
                ' the Catch below is.
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This sends the same option and values to the same procedure as updNota. Only the
    ''' spelling of the id parameter name differs.
    ''' </summary>
    Public Function updNotasFactura(facturaId As String, totalNotas As Decimal, estatusFactura As String) As Boolean
        _daError = String.Empty
        Try
            ' There are four slots: the option, the status, the total and the id.
            Dim sqlParameter As SqlParameter() = New SqlParameter(3) {}

            sqlParameter(0) = New SqlParameter("@opcion", "updFactura")
            sqlParameter(1) = New SqlParameter("@estatusFactura", estatusFactura)
            ' totalNotas is Decimal, so @totalNota is inferred as decimal and keeps exact cents.
            ' For example, 0.1D + 0.2D is exactly 0.3, whereas the same sum in a Double, as
            ' insNotasFactura passes, is 0.30000000000000004.
            sqlParameter(2) = New SqlParameter("@totalNota", totalNotas)
            sqlParameter(3) = New SqlParameter("@facturaId", facturaId)

            If db.SqlExecuteSp(_sqlConexion, "sp_insNotas", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same parameter set as insNotasFactura, but with the insFacturasNota option and a Decimal
    ''' total.
    ''' </summary>
    Public Function insFacturasNota(notaId As String, totalNota As Decimal, facturaId As String, comentario As String, estatusFactura As String, estatusNota As String, importe As String, fecha As String, usuario As String) As Boolean
        _daError = String.Empty
        Try
            ' There are ten slots, in the same layout as insNotasFactura, including the swapped
            ' status positions.
            Dim sqlParameter As SqlParameter() = New SqlParameter(9) {}
            sqlParameter(0) = New SqlParameter("@opcion", "insFacturasNota")
            sqlParameter(1) = New SqlParameter("@notaId", notaId)
            ' This is Decimal, so it is sent as decimal rather than float.
            sqlParameter(2) = New SqlParameter("@totalNota", totalNota)
            sqlParameter(3) = New SqlParameter("@facturaId", facturaId)
            sqlParameter(4) = New SqlParameter("@comentario", comentario)
            sqlParameter(5) = New SqlParameter("@estatusNota", estatusNota)
            sqlParameter(6) = New SqlParameter("@estatusFactura", estatusFactura)
            sqlParameter(7) = New SqlParameter("@importe", importe)
            sqlParameter(8) = New SqlParameter("@fechaAplicada", fecha)
            sqlParameter(9) = New SqlParameter("@usuario", usuario)

            If db.SqlExecuteSp(_sqlConexion, "sp_insNotas", sqlParameter, 30) Then
                Return True
            Else
                ' The database message is not trimmed here, while the Catch below trims the
                ' exception message.
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends option updFactura, so sp_insNotas treats this call like updNotasFactura.
    ''' </summary>
    Public Function updNota(facturaId As String, totalNotas As Decimal, estatusFactura As String) As Boolean
        _daError = String.Empty
        Try
            ' There are four slots, filled in the same order as in updNotasFactura.
            Dim sqlParameter As SqlParameter() = New SqlParameter(3) {}
            sqlParameter(0) = New SqlParameter("@opcion", "updFactura")
            sqlParameter(1) = New SqlParameter("@estatusFactura", estatusFactura)
            sqlParameter(2) = New SqlParameter("@totalNota", totalNotas)
            sqlParameter(3) = New SqlParameter("@facturaID", facturaId)

            If db.SqlExecuteSp(_sqlConexion, "sp_insNotas", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Runs one branch of an area's stored procedure, as the methods above do, and fills
    ''' resultado when it is a DataTable or a DataSet (one table per result set).
    ''' </summary>
    Private Function Ejecuta(sp As String, resultado As Object, ParamArray sqlParameter As SqlParameter()) As Boolean
        ' Clearing here rather than in each wrapper gives every Ejecuta-based method the same
        ' reset, including a wrapper that passes no DataTable.
        _daError = String.Empty
        Try
            Dim ok As Boolean
            ' DataSet is tested first, then DataTable. TypeOf Nothing Is DataSet and TypeOf
            ' Nothing Is DataTable are both False, so the Nothing passed by the ins, upd and del
            ' wrappers, or a caller's Nothing dt, takes the overload without a result and nothing
            ' is filled.
            If TypeOf resultado Is DataSet Then
                ok = db.SqlExecuteSp(_sqlConexion, sp, sqlParameter, 30, CType(resultado, DataSet))
            ElseIf TypeOf resultado Is DataTable Then
                ok = db.SqlExecuteSp(_sqlConexion, sp, sqlParameter, 30, CType(resultado, DataTable))
            Else
                ok = db.SqlExecuteSp(_sqlConexion, sp, sqlParameter, 30)
            End If
            ' Both paths trim before cleaning. For example, a message of two spaces, Error and
            ' CrLf becomes just Error.
            If Not ok Then _daError = db._dbError.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return ok
        Catch ex As Exception
            ' Exceptions raised while the caller evaluates the arguments, such as indexing row or
            ' reading pago, happen before this Try. They propagate to that caller instead of
            ' becoming False.
            _daError = ex.Message.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try
    End Function

    Public Function login(usuario As String, dt As DataTable) As Boolean
        ' Only @opcion and @usuario are sent. No password parameter goes to the procedure from
        ' this method, and any rows the branch returns arrive in dt.
        Return Ejecuta("sp_Usuarios", dt, New SqlParameter("@opcion", "login"), New SqlParameter("@usuario", usuario))
    End Function

    Public Function getUsuarios(dt As DataTable) As Boolean
        ' Only the option is sent. The rows come back in dt.
        Return Ejecuta("sp_Usuarios", dt, New SqlParameter("@opcion", "getUsuarios"))
    End Function

    Public Function getUsuario(usuario As String, dt As DataTable) As Boolean
        Return Ejecuta("sp_Usuarios", dt, New SqlParameter("@opcion", "getUsuario"), New SqlParameter("@usuario", usuario))
    End Function

    Public Function insUsuario(usuario As String, nombre As String, password As String, correo As String, rfc As String, rfcR As String, usrAdmin As Boolean, usrCliente As Boolean, usrCuentas As Boolean, taxId As String) As Boolean
        ' Eleven parameters are sent, including the option. Nothing as resultado selects the call
        ' without a result, and the password is passed exactly as received, as in updPassword.
        Return Ejecuta("sp_Usuarios", Nothing, New SqlParameter("@opcion", "insUsuario"), New SqlParameter("@usuario", usuario), New SqlParameter("@usrNombre", nombre),
                       New SqlParameter("@usrPass", password), New SqlParameter("@usrCorreo", correo), New SqlParameter("@usrRfc", rfc), New SqlParameter("@usrRfc2", rfcR),
                       New SqlParameter("@usrAdmin", usrAdmin), New SqlParameter("@usrCliente", usrCliente), New SqlParameter("@usrCuentas", usrCuentas), New SqlParameter("@taxId", taxId))
    End Function

    Public Function getPermisos(usrId As String, dt As DataTable) As Boolean
        ' The user is identified by @usrId, the same parameter name used by updatePermisos and
        ' delUsuario.
        Return Ejecuta("sp_Usuarios", dt, New SqlParameter("@opcion", "getPermisos"), New SqlParameter("@usrId", usrId))
    End Function

    Public Function getUsuarioFiltroRfc(usrId As String, dt As DataTable) As Boolean
        ' This method and getUsuarioFiltroRfc2 send the same @usrId and differ only in @opcion.
        Return Ejecuta("sp_Usuarios", dt, New SqlParameter("@opcion", "getUsuarioFiltroRfc"), New SqlParameter("@usrId", usrId))
    End Function

    Public Function getUsuarioFiltroRfc2(usrId As String, dt As DataTable) As Boolean
        Return Ejecuta("sp_Usuarios", dt, New SqlParameter("@opcion", "getUsuarioFiltroRfc2"), New SqlParameter("@usrId", usrId))
    End Function

    Public Function loadClientes(rfcEmisor As String, rfcReceptor As String, sort As String, dir As String, dt As DataTable) As Boolean
        ' sort and dir travel as parameter values, not as SQL text built here. rfcReceptor goes to
        ' @rfc.
        Return Ejecuta("sp_Clientes", dt, New SqlParameter("@opcion", "loadClientes"), New SqlParameter("@rfcEmisor", rfcEmisor), New SqlParameter("@rfc", rfcReceptor),
                       New SqlParameter("@sort", sort), New SqlParameter("@dir", dir))
    End Function

    Public Function getCliente(clienteId As Integer, dt As DataTable) As Boolean
        ' clienteId is Integer and sent as int. loadBancosEditar sends @clienteId as a String
        ' instead.
        Return Ejecuta("sp_Clientes", dt, New SqlParameter("@opcion", "getCliente"), New SqlParameter("@clienteId", clienteId))
    End Function

    Public Function getClienteByRfc(rfc As String, rfcEmisor As String, taxId As String, dt As DataTable) As Boolean
        ' This method and getRfcCliente send identical parameters and differ only in @opcion.
        Return Ejecuta("sp_Clientes", dt, New SqlParameter("@opcion", "getClienteByRfc"), New SqlParameter("@rfc", rfc), New SqlParameter("@rfcEmisor", rfcEmisor), New SqlParameter("@taxId", taxId))
    End Function

    Public Function getRfcCliente(rfc As String, rfcEmisor As String, taxId As String, dt As DataTable) As Boolean
        Return Ejecuta("sp_Clientes", dt, New SqlParameter("@opcion", "getRfcCliente"), New SqlParameter("@rfc", rfc), New SqlParameter("@rfcEmisor", rfcEmisor), New SqlParameter("@taxId", taxId))
    End Function

    ''' <summary>
    ''' A row of the "Clientes" sheet: RFC, name, mail, credit days, alert start, periodicity, mail
    ''' sending ("1"), contact mail, phone, bank name, bank RFC, account, CLABE, issuer RFC, tax id.
    ''' </summary>
    Public Function insClientes(row As String()) As Boolean
        ' row must have at least 15 elements, indexes 0 to 14. A shorter array throws
        ' IndexOutOfRangeException, and a Nothing row throws NullReferenceException, while the
        ' arguments are evaluated, so either exception reaches the caller. @envio is True only
        ' when row(6) is exactly "1". For example, "true", " 1", "" or Nothing all give False.
        Return Ejecuta("sp_Clientes", Nothing, New SqlParameter("@opcion", "insClienteExcel"), New SqlParameter("@rfc", row(0)), New SqlParameter("@nombre", row(1)),
                       New SqlParameter("@correo", row(2)), New SqlParameter("@credito", row(3)), New SqlParameter("@inicio", row(4)), New SqlParameter("@periodicidad", row(5)),
                       New SqlParameter("@envio", row(6) = "1"), New SqlParameter("@correoContacto", row(7)), New SqlParameter("@telefonoContacto", row(8)),
                       New SqlParameter("@nombreBanco", row(9)), New SqlParameter("@rfcBanco", row(10)), New SqlParameter("@cuenta", row(11)), New SqlParameter("@clabe", row(12)),
                       New SqlParameter("@rfcEmisor", row(13)), New SqlParameter("@taxId", row(14)))
    End Function

    Public Function loadBancosEditar(clienteId As String, dt As DataTable) As Boolean
        ' clienteId is a String here, so @clienteId is inferred as nvarchar.
        Return Ejecuta("sp_Clientes", dt, New SqlParameter("@opcion", "loadBancosEditar"), New SqlParameter("@clienteId", clienteId))
    End Function

    Public Function getBancoCliente(rfc As String, dt As DataTable) As Boolean
        ' The bank rows are looked up by the client's rfc alone.
        Return Ejecuta("sp_Clientes", dt, New SqlParameter("@opcion", "getBancoCliente"), New SqlParameter("@rfc", rfc))
    End Function

    Public Function getEmisores(dt As DataTable) As Boolean
        ' Only the option is sent. The issuers come back in dt.
        Return Ejecuta("sp_Emisores", dt, New SqlParameter("@opcion", "getEmisores"))
    End Function

    Public Function insEmisor(rfc, razonS, licencia, smtpD, smtpP, mail, mailP, mailA, mailUser, mailPass, mailDominio, serie, lugarExp, regimen, formato) As Boolean
        ' Sixteen parameters are sent: the option plus all fifteen arguments. These include
        ' @mailPassword and @dominio, which updEmisor does not send, and each type follows the
        ' argument's runtime value.
        Return Ejecuta("sp_Emisores", Nothing, New SqlParameter("@opcion", "insEmisor"), New SqlParameter("@rfc", rfc), New SqlParameter("@nombre", razonS),
                       New SqlParameter("@licencia", licencia), New SqlParameter("@smtp", smtpD), New SqlParameter("@puertoSmtp", smtpP), New SqlParameter("@cuentaSalida", mail),
                       New SqlParameter("@password", mailP), New SqlParameter("@autentificacionSsl", mailA), New SqlParameter("@usuario", mailUser),
                       New SqlParameter("@mailPassword", mailPass), New SqlParameter("@dominio", mailDominio), New SqlParameter("@serie", serie),
                       New SqlParameter("@lugarExp", lugarExp), New SqlParameter("@regimenFiscal", regimen), New SqlParameter("@formatoPdf", formato))
    End Function

    Public Function getLiencia(rfc As String, dt As DataTable) As Boolean
        ' The option text sent is getLicencia, while the method is named getLiencia. Callers use
        ' the method name.
        Return Ejecuta("sp_Emisores", dt, New SqlParameter("@opcion", "getLicencia"), New SqlParameter("@rfc", rfc))
    End Function

    Public Function loadRFCEmisor(dt As DataTable) As Boolean
        Return Ejecuta("sp_Emisores", dt, New SqlParameter("@opcion", "loadRFCEmisor"))
    End Function

    Public Function loadBancos(dt As DataTable, rfcEmisor As String, opcion As String) As Boolean
        ' @opcion comes from the caller, so this one method can run any branch of sp_Bancos.
        ' rfcEmisor goes to @rfcEmisores.
        Return Ejecuta("sp_Bancos", dt, New SqlParameter("@opcion", opcion), New SqlParameter("@rfcEmisores", rfcEmisor))
    End Function

    Public Function getBanco(bancoId As Integer, dt As DataTable) As Boolean
        ' bancoId is Integer here and sent as int. delBanco sends @bancoId as a String.
        Return Ejecuta("sp_Bancos", dt, New SqlParameter("@opcion", "getBanco"), New SqlParameter("@bancoId", bancoId))
    End Function

    Public Function delBanco(bancoId As String) As Boolean
        ' Nothing is passed as resultado, so no rows are read back.
        Return Ejecuta("sp_Bancos", Nothing, New SqlParameter("@opcion", "delBanco"), New SqlParameter("@bancoId", bancoId))
    End Function

    Public Function loadBancoEmisorPago(rfc As String, dt As DataTable) As Boolean
        ' The accounts are looked up by @rfc for the payment screens.
        Return Ejecuta("sp_Bancos", dt, New SqlParameter("@opcion", "loadBancoEmisorPago"), New SqlParameter("@rfc", rfc))
    End Function

    Public Function getFacturas(serie As String, folio As String, rfcE As String, rfcR As String, fecha1 As String, fecha2 As String, sort As String, dir As String, estatus As String, usrRfc As String, usrRfc2 As String, usrAdmin As String, dt As DataTable, facturaId As String) As Boolean
        ' Fourteen parameters are sent. Every filter, sort, dir and usrAdmin is a String, so each
        ' is inferred as nvarchar, and sp_Facturas decides how empty values are filtered.
        Return Ejecuta("sp_Facturas", dt, New SqlParameter("@opcion", "getFacturas"), New SqlParameter("@serie", serie), New SqlParameter("@folio", folio),
                       New SqlParameter("@rfcE", rfcE), New SqlParameter("@rfcR", rfcR), New SqlParameter("@fecha1", fecha1), New SqlParameter("@fecha2", fecha2),
                       New SqlParameter("@sort", sort), New SqlParameter("@dir", dir), New SqlParameter("@estatus", estatus), New SqlParameter("@usrRfc", usrRfc),
                       New SqlParameter("@usrRfc2", usrRfc2), New SqlParameter("@usrAdmin", usrAdmin), New SqlParameter("@facturaId", facturaId))
    End Function

    Public Function loadEstatus(dt As DataTable) As Boolean
        ' Only the option is sent. The status list comes back in dt.
        Return Ejecuta("sp_Facturas", dt, New SqlParameter("@opcion", "loadEstatus"))
    End Function

    Public Function getRechazo(rfcE As String, rfcR As String, fecha1 As String, fecha2 As String, sort As String, dir As String, estatus As String, dt As DataTable) As Boolean
        ' This uses the same date, RFC, sort and status parameters as getFacturas, without serie,
        ' folio, facturaId or the user fields.
        Return Ejecuta("sp_Facturas", dt, New SqlParameter("@opcion", "getRechazo"), New SqlParameter("@rfcE", rfcE), New SqlParameter("@rfcR", rfcR),
                       New SqlParameter("@fecha1", fecha1), New SqlParameter("@fecha2", fecha2), New SqlParameter("@sort", sort), New SqlParameter("@dir", dir),
                       New SqlParameter("@estatus", estatus))
    End Function

    Public Function getReportes(dt As DataTable) As Boolean
        ' Only the option is sent.
        Return Ejecuta("sp_Facturas", dt, New SqlParameter("@opcion", "getReportes"))
    End Function

    Public Function getConsulta(facturaId As String, dt As DataTable) As Boolean
        ' The invoice is identified by @facturaId alone.
        Return Ejecuta("sp_Facturas", dt, New SqlParameter("@opcion", "getConsulta"), New SqlParameter("@facturaId", facturaId))
    End Function

    Public Function insCfd(xml As String, estatus As String, cadenaOriginal As String, estatusSat As String, version As String, dt As DataTable) As Boolean
        ' xml and cadenaOriginal go as nvarchar strings, and any row the insCfd branch returns
        ' lands in dt.
        Return Ejecuta("sp_Facturas", dt, New SqlParameter("@opcion", "insCfd"), New SqlParameter("@xml", xml), New SqlParameter("@estatus", estatus),
                       New SqlParameter("@cadenaOriginal", cadenaOriginal), New SqlParameter("@estatusSat", estatusSat), New SqlParameter("@version", version))
    End Function

    Public Function getRFC(tipo As String, facturaId As String, dt As DataTable) As Boolean
        ' @tipo and @facturaId select which RFC the branch returns.
        Return Ejecuta("sp_Facturas", dt, New SqlParameter("@opcion", "getRFC"), New SqlParameter("@tipo", tipo), New SqlParameter("@facturaId", facturaId))
    End Function

    Public Function RevisaRFC(tipo As String, rfc As String, dt As DataTable) As Boolean
        ' This uses the same @tipo as getRFC, but checks an RFC value instead of an invoice id.
        Return Ejecuta("sp_Facturas", dt, New SqlParameter("@opcion", "RevisaRFC"), New SqlParameter("@tipo", tipo), New SqlParameter("@rfc", rfc))
    End Function

    Public Function loadMoneda(dt As DataTable) As Boolean
        ' Only the option is sent. The currency catalog comes back in dt.
        Return Ejecuta("sp_Pagos", dt, New SqlParameter("@opcion", "loadMoneda"))
    End Function

    Public Function loadFormaPago(dt As DataTable) As Boolean
        ' Only the option is sent. The payment form catalog comes back in dt.
        Return Ejecuta("sp_Pagos", dt, New SqlParameter("@opcion", "loadFormaPago"))
    End Function

    Public Function loadPagos(start As String, limit As String, sort As String, dir As String, facturaId As String, dt As DataTable) As Boolean
        ' start and limit are Strings, so they are sent as nvarchar along with sort, dir and the
        ' invoice id.
        Return Ejecuta("sp_Pagos", dt, New SqlParameter("@opcion", "loadPagos"), New SqlParameter("@start", start), New SqlParameter("@limit", limit),
                       New SqlParameter("@sort", sort), New SqlParameter("@dir", dir), New SqlParameter("@facturaId", facturaId))
    End Function

    ''' <summary>
    ''' The last table of ds names the tables before it.
    ''' </summary>
    Public Function getPago(facturaId As String, pagoId As String, ds As DataSet) As Boolean
        ' ds is a DataSet, so Ejecuta takes its DataSet branch and each result set becomes one
        ' table.
        Return Ejecuta("sp_Pagos", ds, New SqlParameter("@opcion", "getPago"), New SqlParameter("@facturaId", facturaId), New SqlParameter("@pagoId", pagoId))
    End Function

    Public Function getPagoEdit(pagoId As String, dt As DataTable) As Boolean
        ' The payment is identified by @pagoId alone.
        Return Ejecuta("sp_Pagos", dt, New SqlParameter("@opcion", "getPagoEdit"), New SqlParameter("@pagoId", pagoId))
    End Function

    Public Function loadInfoPago(pagoId As String, dt As DataTable) As Boolean
        ' The payment is identified by @pagoId alone.
        Return Ejecuta("sp_Pagos", dt, New SqlParameter("@opcion", "loadInfoPago"), New SqlParameter("@pagoId", pagoId))
    End Function

    Public Function loadInfoDR(pagoId As String, dt As DataTable) As Boolean
        ' This sends the same @pagoId as loadInfoPago, under a different branch.
        Return Ejecuta("sp_Pagos", dt, New SqlParameter("@opcion", "loadInfoDR"), New SqlParameter("@pagoId", pagoId))
    End Function

    Private Function ParametrosPago(opcion As String, pago As Pagos, archivo As Byte()) As List(Of SqlParameter)
        ' This builds seventeen parameters, always beginning with @opcion and @archivo. It returns
        ' a List so insFacturaAPagos can append to it. Reading pago's members happens here, so a
        ' Nothing pago throws NullReferenceException in the caller before Ejecuta runs.
        Return New List(Of SqlParameter) From {New SqlParameter("@opcion", opcion), New SqlParameter("@archivo", archivo), New SqlParameter("@noOperacion", pago.noOperacion),
            New SqlParameter("@fecha", pago.fecha), New SqlParameter("@moneda", pago.moneda), New SqlParameter("@tipoCambio", pago.tipoCambio), New SqlParameter("@banco", pago.banco),
            New SqlParameter("@cuentaBeneficiario", pago.cuentaBeneficiario), New SqlParameter("@monto", pago.monto), New SqlParameter("@formaPago", pago.formaPago),
            New SqlParameter("@nombreArchivo", pago.nombreArchivo), New SqlParameter("@comentario", pago.comentario), New SqlParameter("@bancoId", pago.bancoid),
            New SqlParameter("@bancoEmisor", pago.bancoEmisor), New SqlParameter("@rfcBancoEmisor", pago.rfcBancoEmisor), New SqlParameter("@cuentaOrdenante", pago.cuentaOrdenante),
            New SqlParameter("@rfcCuentaBen", pago.rfcCuentaBen)}
    End Function

    ''' <summary>
    ''' Saves one payment with its PDF and returns its PAGOID in dt.
    ''' </summary>
    Public Function insFacturasAPago(archivo As Byte(), pago As Pagos, dt As DataTable) As Boolean
        ' ToArray hands the seventeen parameters to Ejecuta's ParamArray as one array.
        Return Ejecuta("sp_Pagos", dt, ParametrosPago("insFacturasAPago", pago, archivo).ToArray())
    End Function

    Public Function updFacturasAPago(factura As Facturas, pagoId As String, pago As Pagos) As Boolean
        ' tipoCambioDR and parcialidad come from factura here, while insFacturaAPagos takes them
        ' from pago. factura.APLICAMONTO goes to @importe. A Nothing factura throws before Ejecuta
        ' runs.
        Return Ejecuta("sp_Pagos", Nothing, New SqlParameter("@opcion", "updFacturasAPago"), New SqlParameter("@pagoId", pagoId), New SqlParameter("@facturaId", factura.ID),
                       New SqlParameter("@importe", factura.APLICAMONTO), New SqlParameter("@tipoCambioDR", factura.TIPOCAMBIODR), New SqlParameter("@parcialidad", factura.parcialidad))
    End Function

    Public Function insFacturaAPagos(factura As Facturas, archivo As Byte(), pago As Pagos) As Boolean
        Dim sqlParameter As List(Of SqlParameter) = ParametrosPago("insFacturaAPagos", pago, archivo)
        ' This appends the invoice id, exchange rate and installment to the seventeen shared
        ' parameters, for twenty in all.
        sqlParameter.AddRange({New SqlParameter("@facturaId", factura.ID), New SqlParameter("@tipoCambioDR", pago.tipoCambioDR), New SqlParameter("@parcialidad", pago.parcialidad)})
        ' Nothing as resultado means no result is read back, unlike insFacturasAPago.
        Return Ejecuta("sp_Pagos", Nothing, sqlParameter.ToArray())
    End Function

    Public Function updEstatusPago(relacion As String, id As String, motivo As String, saldos As String) As Boolean
        ' All four values are Strings, sent as nvarchar under the updEstatusPago branch.
        Return Ejecuta("UpdEstatusPago", Nothing, New SqlParameter("@opcion", "updEstatusPago"), New SqlParameter("@relacion", relacion), New SqlParameter("@id", id),
                       New SqlParameter("@comentarios", motivo), New SqlParameter("@saldos", saldos))
    End Function

    Public Function updEditPago(xmlPago As String) As Boolean
        ' The whole edit travels as one XML string in @xmlPago.
        Return Ejecuta("UpdEstatusPago", Nothing, New SqlParameter("@opcion", "updEditPago"), New SqlParameter("@xmlPago", xmlPago))
    End Function

    Public Function loadNotas(rfcEmisor As String, rfcReceptor As String, dt As DataTable) As Boolean
        ' rfcReceptor goes to @rfcReceptor here, whereas loadClientes sends the receiver RFC as
        ' @rfc.
        Return Ejecuta("sp_insNotas", dt, New SqlParameter("@opcion", "loadNotas"), New SqlParameter("@rfcEmisor", rfcEmisor), New SqlParameter("@rfcReceptor", rfcReceptor))
    End Function

    Public Function loadNotasAplicadas(start As String, limit As String, sort As String, dir As String, facturaId As String, dt As DataTable) As Boolean
        Return Ejecuta("sp_insNotas", dt, New SqlParameter("@opcion", "loadNotasAplicadas"), New SqlParameter("@sort", sort), New SqlParameter("@dir", dir), New SqlParameter("@facturaId", facturaId))
    End Function

    Public Function insSaldarSinComplemento(facturaId As String, motivoId As String, fechaSaldada As Integer, fechaAplicada As String, comentario As String, monto As String, usuario As String) As Boolean
        ' fechaSaldada is Integer and sent as int, while fechaAplicada is a String. monto goes to
        ' @importe, the same name insNotasFactura uses.
        Return Ejecuta("sp_insNotas", Nothing, New SqlParameter("@opcion", "insSaldarSinComplemento"), New SqlParameter("@facturaId", facturaId), New SqlParameter("@motivoId", motivoId),
                       New SqlParameter("@fechaSaldada", fechaSaldada), New SqlParameter("@fechaAplicada", fechaAplicada), New SqlParameter("@comentario", comentario),
                       New SqlParameter("@importe", monto), New SqlParameter("@usuario", usuario))
    End Function

    Public Function loadFSaldada(facturaId As String, dt As DataTable) As Boolean
        ' The invoice is identified by @facturaId alone.
        Return Ejecuta("sp_insNotas", dt, New SqlParameter("@opcion", "loadFSaldada"), New SqlParameter("@facturaId", facturaId))
    End Function

    Public Function getImgBienvenida(dt As DataTable) As Boolean
        ' Only the option is sent. The image row comes back in dt.
        Return Ejecuta("sp_Imagen", dt, New SqlParameter("@opcion", "getImgBienvenida"))
    End Function

    Public Function insImgBienvenida(imagen As Byte()) As Boolean
        ' imagen is a Byte array, so @imagen is inferred as varbinary.
        Return Ejecuta("sp_Imagen", Nothing, New SqlParameter("@opcion", "insImgBienvenida"), New SqlParameter("@imagen", imagen))
    End Function

End Class
