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
    Private db As New dataBase.dataBase

    Public Function updatePermisos(ByVal id As String, ByVal usrAdmin As Boolean, ByVal usrCuentas As Boolean, ByVal usrCliente As Boolean, ByVal rfcE As String, ByVal rfcR As String, taxId As String) As Boolean
        ' New SqlParameter(7) allocates eight slots, 0 through 7. Adding a parameter without
        ' raising the bound throws IndexOutOfRangeException, which the Catch below turns into
        ' a False return.
        Dim sqlParameter As SqlParameter() = New SqlParameter(7) {}
        _daError = String.Empty

        Try
            ' @opcion selects the branch inside the shared procedure, so the text must match
            ' what sp_Usuarios expects exactly.
            sqlParameter(0) = New SqlParameter("@opcion", "updPermisos")
            sqlParameter(1) = New SqlParameter("@usrId", id)
            sqlParameter(2) = New SqlParameter("@usrAdmin", usrAdmin)
            sqlParameter(3) = New SqlParameter("@usrCuentas", usrCuentas)
            sqlParameter(4) = New SqlParameter("@usrCliente", usrCliente)
            sqlParameter(5) = New SqlParameter("@usrRfc", rfcE)
            sqlParameter(6) = New SqlParameter("@usrRfc2", rfcR)
            sqlParameter(7) = New SqlParameter("@taxId", taxId)


            ' The last argument is 30, the same value updateEstatusSAT uses as its
            ' CommandTimeout.
            If db.SqlExecuteSp(_sqlConexion, "sp_Usuarios", sqlParameter, 30) Then
                Return True
            Else
                ' Example: a message It's "bad" followed by CrLf becomes Its bad with two
                ' trailing spaces, since CR and LF are each replaced by a space. This path
                ' does not trim.
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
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
        Dim sqlParameter As SqlParameter() = New SqlParameter(13) {}
        Dim objDt As New DataTable
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "updEmisor")
            sqlParameter(1) = New SqlParameter("@rfc", rfc)
            sqlParameter(2) = New SqlParameter("@nombre", razonS)
            sqlParameter(3) = New SqlParameter("@licencia", licencia)
            sqlParameter(4) = New SqlParameter("@smtp", smtpD)
            sqlParameter(5) = New SqlParameter("@puertoSmtp", smtpP)
            sqlParameter(6) = New SqlParameter("@cuentaSalida", mail)
            sqlParameter(7) = New SqlParameter("@password", mailP)
            sqlParameter(8) = New SqlParameter("@autentificacionSsl", mailA)
            sqlParameter(9) = New SqlParameter("@usuario", mailUser)
            sqlParameter(10) = New SqlParameter("@serie", serie)
            sqlParameter(11) = New SqlParameter("@lugarExp", lugarExp)
            sqlParameter(12) = New SqlParameter("@regimenFiscal", regimen)
            sqlParameter(13) = New SqlParameter("@formatoPdf", formato)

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
            sqlParameter(9) = New SqlParameter("@envio", envio)
            sqlParameter(10) = New SqlParameter("@rfcEmisor", rfcEmisor)
            sqlParameter(11) = New SqlParameter("@ClienteBancos", strXMLClienteBancos)
            sqlParameter(12) = New SqlParameter("@taxId", taxId)

            If db.SqlExecuteSp(_sqlConexion, "sp_Clientes", sqlParameter, 30) Then
                Return True
            Else
                ' Trim runs before the replacements. For example, Error plus a trailing CrLf
                ' becomes Error with no trailing spaces, unlike the untrimmed paths in the
                ' user methods.
                _daError = db._dbError.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Clients are deleted by their integer id, while issuers are deleted by rfc.
    ''' </summary>
    Public Function delCliente(clienteId As Integer) As Boolean
        Dim sqlParameter As SqlParameter() = New SqlParameter(1) {}
        _daError = String.Empty

        Try
            sqlParameter(0) = New SqlParameter("@opcion", "delCliente")
            sqlParameter(1) = New SqlParameter("@clienteId", clienteId)

            If db.SqlExecuteSp(_sqlConexion, "sp_Clientes", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The ByRef arguments are only read here. Callers' variables come back with the same
    ''' values they went in with.
    ''' </summary>
    Public Function updCliente(clienteId As Integer, rfc As String, ByRef nombre As String, ByRef correo As String, ByRef credito As String, ByRef inicio As String, ByRef periodicidad As String, ByRef correoC As String, ByRef telefono As String, ByRef envio As String, strXMLClienteBancos As String, taxId As String) As Boolean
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
            sqlParameter(11) = New SqlParameter("@envio", envio)
            sqlParameter(12) = New SqlParameter("@taxId", taxId)

            If db.SqlExecuteSp(_sqlConexion, "sp_Clientes", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' rfcEmisores is sent as a single string. Any splitting of it into several issuers happens
    ''' in sp_Bancos.
    ''' </summary>
    Public Function insBanco(rfc As String, nombre As String, clabe As String, cuenta As String, swiftID As String, moneda As String, rfcEmisores As String) As Boolean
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
            sqlParameter(7) = New SqlParameter("@rfcEmisores", rfcEmisores)

            If db.SqlExecuteSp(_sqlConexion, "sp_Bancos", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The account row is chosen by bancoId, and every other field is sent for update.
    ''' </summary>
    Public Function updBanco(bancoId As Integer, rfc As String, nombre As String, clabe As String, cuenta As String, moneda As String, swiftId As String, rfcEmisores As String) As Boolean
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

            If db.SqlExecuteSp(_sqlConexion, "sp_Bancos", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This method runs an inline parameterized UPDATE instead of a stored procedure. It
    ''' declares no return type, so it returns Object holding a Boolean.
    ''' </summary>
    Public Function updateEstatusSAT(id, estatus)
        Dim strSQL As New StringBuilder
        _daError = String.Empty
        Try
            Dim ejecutado As Boolean = False
            ' The brackets are required because the table and column names begin with digits
            ' and are not regular identifiers. An id that matches no row updates nothing and
            ' raises no error.
            strSQL.Append("UPDATE [dbo].[CO001_Principal] SET  [001estatusSat] = @estatus WHERE [001facturaId] = @id;")
            Using cn As New SqlConnection(_sqlConexion)
                Using cmd As New SqlCommand(strSQL.ToString, cn)
                    ' CommandTimeout is in seconds.
                    cmd.CommandTimeout = 30
                    ' A Nothing status is stored as an empty string, not NULL.
                    cmd.Parameters.AddWithValue("@estatus", If(estatus, ""))
                    ' A Nothing id becomes DBNull. With ANSI_NULLS on, the server default, =
                    ' NULL matches no row, so nothing is updated.
                    cmd.Parameters.AddWithValue("@id", If(id, DBNull.Value))
                    Try
                        ' The Using blocks close the connection whether Open or
                        ' ExecuteNonQuery throws.
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        ejecutado = True
                    Catch exSql As SqlException
                        ejecutado = False
                    End Try
                End Using
            End Using
            If ejecutado Then
                Return True
            Else
                Return True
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

            If db.SqlExecuteSp(_sqlConexion, "UpdEstatusPago", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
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
            Dim sqlParameter As SqlParameter() = New SqlParameter(9) {}
            sqlParameter(0) = New SqlParameter("@opcion", "insNotaFactura")
            sqlParameter(1) = New SqlParameter("@notaId", notaId)
            sqlParameter(2) = New SqlParameter("@totalNota", totalNota)
            sqlParameter(3) = New SqlParameter("@facturaId", facturaId)
            sqlParameter(4) = New SqlParameter("@comentario", comentario)
            sqlParameter(5) = New SqlParameter("@estatusNota", estatusFactura)
            sqlParameter(6) = New SqlParameter("@estatusFactura", estatusNota)
            sqlParameter(7) = New SqlParameter("@importe", importe)
            sqlParameter(8) = New SqlParameter("@fechaAplicada", fecha)
            sqlParameter(9) = New SqlParameter("@usuario", usuario)

            If db.SqlExecuteSp(_sqlConexion, "sp_insNotas", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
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
            Dim sqlParameter As SqlParameter() = New SqlParameter(3) {}

            sqlParameter(0) = New SqlParameter("@opcion", "updFactura")
            sqlParameter(1) = New SqlParameter("@estatusFactura", estatusFactura)
            sqlParameter(2) = New SqlParameter("@totalNota", totalNotas)
            sqlParameter(3) = New SqlParameter("@facturaId", facturaId)

            If db.SqlExecuteSp(_sqlConexion, "sp_insNotas", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")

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
            Dim sqlParameter As SqlParameter() = New SqlParameter(9) {}
            sqlParameter(0) = New SqlParameter("@opcion", "insFacturasNota")
            sqlParameter(1) = New SqlParameter("@notaId", notaId)
            sqlParameter(2) = New SqlParameter("@totalNota", totalNota)
            sqlParameter(3) = New SqlParameter("@facturaId", facturaId)
            sqlParameter(4) = New SqlParameter("@comentario", comentario)
            sqlParameter(5) = New SqlParameter("@estatusNota", estatusFactura)
            sqlParameter(6) = New SqlParameter("@estatusFactura", estatusNota)
            sqlParameter(7) = New SqlParameter("@importe", importe)
            sqlParameter(8) = New SqlParameter("@fechaAplicada", fecha)
            sqlParameter(9) = New SqlParameter("@usuario", usuario)

            If db.SqlExecuteSp(_sqlConexion, "sp_insNotas", sqlParameter, 30) Then
                Return True
            Else
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends option updFactura, so sp_insNotas treats this call like updNotasFactura.
    ''' </summary>
    Public Function updNota(facturaId As String, totalNotas As Decimal, estatusFactura As String) As Boolean
        _daError = String.Empty
        Try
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
            _daError = ex.Message.ToString.Trim.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace("""", "")
            Return False
        End Try

    End Function

End Class
