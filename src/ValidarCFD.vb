' Validates one submitted CFD/CFDI XML invoice, stores it, and can email a PDF summary of the
' outcome. validarXML drives each run. limpiarVariables resets per-document state, and
' CargaVariables parses the XML and configures the shared validator from app settings, session
' values and the license table. Then validaRfcCliente, the validator's Comprobante_Validar, a
' commercial check and insCfd run, each only while _boolProceso stays True. Results are left in
' public fields such as _resultado, _strEstatus and _boolCfdi, which enviaCorreo and escribirLog
' also read, so those two depend on a prior validarXML call.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq


Public Class ValidarCFD

    Dim Mail As New Mail
    Dim DataAccess As New DataAccess
    ''' <summary>
    ''' The validator is shared by every method here. It is created once per instance and only
    ''' reconfigured, never replaced, so properties that CargaVariables does not set, such as
    ''' ValidaReceptor, keep their earlier values.
    ''' </summary>
    Dim _dllValidacion As New CfdiDetecno.Clases.Detecno

    ''' <summary>
    ''' Receives the cfdid of the last row returned by insCfd.
    ''' </summary>
    Dim _cfdid As String = String.Empty

    ''' <summary>
    ''' Session values (usrRfc, usrRfc2, usrTaxId, correo, cc, cco) are read through this object.
    ''' </summary>
    Dim oStart As New Start

    ''' <summary>
    ''' Recreated by limpiarVariables for each document and loaded in CargaVariables.
    ''' </summary>
    Dim xmlDoc As New Xml.XmlDocument
    Dim VC As New ValidacionComercial

    ''' <summary>
    ''' Holds the message of the latest step, as HTML with &lt;br&gt; breaks. Later steps overwrite
    ''' it, and so does escribirLog when writing the log fails.
    ''' </summary>
    Public _resultado As String = String.Empty
    Public _strFileName As String = String.Empty
    Public _strXMLo As String = String.Empty
    Public _strXMLCorreo As String = String.Empty
    ''' <summary>
    ''' Status code stored with the invoice, set from the validator result in validarXML (1, 6 or
    ''' 7).
    ''' </summary>
    Public _strEstatus As String = String.Empty
    Public _strRfcReceptor As String = String.Empty
    Public _strRfcEmisor As String = String.Empty
    Public _strTipoComprobante As String = String.Empty
    ''' <summary>
    ''' A 3 x 12 table: row 0 holds check ids, row 1 labels, row 2 status values.
    ''' </summary>
    Public _arrValidacion(,) As String
    Public _boolCfdi As Boolean = False
    ''' <summary>
    ''' Gates each later step of validarXML; a failing step sets it False.
    ''' </summary>
    Public _boolProceso As Boolean = True
    Public _dbError As String = String.Empty

	''' <summary>
	''' These are read when the object is created. A missing key throws from ToString or Trim, so New fails.
	''' </summary>
	Public _strAppId = System.Configuration.ConfigurationManager.AppSettings("idApp").ToString().Trim()
	Public _strPathEsquema = System.Configuration.ConfigurationManager.AppSettings("PathEsquema").Trim()
	Public _strPathEstilos = System.Configuration.ConfigurationManager.AppSettings("PathEstilos").Trim()
	''' <summary>
	''' Fields declared without As are Object. These values are handed unchanged to the validator in
	''' CargaVariables.
	''' </summary>
	Public _strSqlConexion = EncriptacionAES.sqlConexion
	Public _strSqlTimeOut = System.Configuration.ConfigurationManager.AppSettings("TimeOut").Trim()
    Private _strVersionCFDI = String.Empty
    ''' <summary>
    ''' RFC used for the license lookup: the issuer's for version 3.x, the receiver's for other
    ''' versions.
    ''' </summary>
    Private strRfcLicencia As String = String.Empty
    ''' <summary>
    ''' Set to 900-1 when the license lookup returns no row.
    ''' </summary>
    Public _strRechazoId As String = String.Empty
    ''' <summary>
    ''' When True, CargaVariables skips reading the version and RFCs from the XML.
    ''' </summary>
    Private boolGenericoRfc As Boolean = False
    Public validaWsSat As Boolean = CBool(System.Configuration.ConfigurationManager.AppSettings("ValidaWsSat"))


    ''' <summary>
    ''' Returns True only when the document passed every check and was stored; on failure _resultado
    ''' holds the reason. Example: type "E" with EstatusId "1", a passing commercial check and a
    ''' successful insert returns True with _strEstatus 6.
    ''' </summary>
    Public Function validarXML(ByVal xml As String, fileName As String) As Boolean
		Try	
			Dim ValidacionComercial As New ValidacionComercial
			limpiarVariables()
			Dim table As New DataTable
			_strFileName = fileName.Trim()
			_strXMLo = xml
			' The success message is preset, so it survives unless a later step replaces it.
			_resultado = "Comprobante Valido<br><br>Comprobante guardado correctamente<br><br>" & _dllValidacion.VersionDll
			' A CargaVariables failure does not return here. The gated steps are skipped, but the
			' status mapping below still runs.
			If Not CargaVariables() Then _boolProceso = False
            If _boolProceso = True Then
                If Not validaRfcCliente() Then
                    ' The log is written with the RFC-check message already in _resultado; if
                    ' writing fails, escribirLog replaces that message.
                    escribirLog(1, "Validar RFC Cliente")
                    _boolProceso = False
                    Return False
                End If
            End If

			If _boolProceso Then
				_boolProceso = _dllValidacion.Comprobante_Validar()
				_strEstatus = _dllValidacion.EstatusId
                _strTipoComprobante = _dllValidacion.TipoComprobante
				' Quotes and line breaks are stripped from the validator's message, keeping it on
				' one line without quote characters.
				_resultado = _dllValidacion.Resultado.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(Chr(34), "")
            End If

            ' Runs even when processing already stopped, reading whatever EstatusId the validator
            ' holds. EstatusId "1" with ingreso/I gives 1 and egreso/E gives 6, while other types
            ' keep 1. Any other EstatusId gives 7.
            If _dllValidacion.EstatusId.Equals("1") Then
                If _dllValidacion.TipoComprobante.ToLower.Equals("ingreso") = True Or _dllValidacion.TipoComprobante.Equals("I") Then
                    ' The Integer is converted implicitly to the string "1".
                    _strEstatus = 1
                ElseIf _dllValidacion.TipoComprobante.ToLower.Equals("egreso") = True Or _dllValidacion.TipoComprobante.Equals("E") Then
                    _strEstatus = 6
                End If
            Else
                _strEstatus = 7
            End If


            If _boolProceso Then

				' The commercial check sees only the type and complement extracted by the
				' validator.
				ValidacionComercial.TipoComprobante = _dllValidacion.TipoComprobante
                ValidacionComercial.Complemento = _dllValidacion.Complemento
                If Not ValidacionComercial.Validar() Then
                    _resultado = "Comprobante Invalido<br><br>" & ValidacionComercial.Resultado.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(Chr(34), "")
                    _boolProceso = False
                    _strEstatus = 7
                End If
            End If


            If _boolProceso Then
                ' Storage runs last, so only documents that passed every check are inserted. A
                ' failed insert returns False with the database reason appended.
                If Not insCfd(table) Then
                    _resultado = "Comprobante Valido<br>No se pudo guardar el comprobante<br>" & _dbError.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(Chr(34), "")
                    Return False
                End If
            End If

            Return _boolProceso
        Catch ex As Exception
            _resultado = "Modulo:Valida XML<br><br>Descripcion:<br>" & ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(Chr(34), "")
			Return False
		End Try
    End Function

    Public Sub ArregloValidaciones()

        ' ReDim Preserve may change only the last bound, so an existing array must already have a
        ' first bound of 2; when the field is Nothing, a new array is created. Every check starts
        ' with status "-1".
        ReDim Preserve _arrValidacion(2, 11)
        ''''''''' Encabezado

        _arrValidacion(0, 0) = "1" '' Valido XML
        _arrValidacion(0, 1) = "2" '' Fecha
        _arrValidacion(0, 2) = "3" '' Receptor
        _arrValidacion(0, 3) = "4" '' Emisor
        _arrValidacion(0, 4) = "5" '' Normalizacion
        _arrValidacion(0, 5) = "6" '' Estructura XML
        _arrValidacion(0, 6) = "7" '' Folios
        _arrValidacion(0, 7) = "8" '' Certificado
        _arrValidacion(0, 8) = "9" '' Cadena Original
        _arrValidacion(0, 9) = "10" '' Sello
        _arrValidacion(0, 10) = "11" '' Comprobante Nuevo
        _arrValidacion(0, 11) = "12" '' Validacion WS Sat

        _arrValidacion(1, 0) = "XML Valido"
        _arrValidacion(1, 1) = "Fecha Valida"
        _arrValidacion(1, 2) = "Receptor Valido"
        _arrValidacion(1, 3) = "Emisor Valido"
        _arrValidacion(1, 4) = "Normalizacion Valida"
        _arrValidacion(1, 5) = "Estructura XML Valida"
        _arrValidacion(1, 6) = "Folios Validos"
        _arrValidacion(1, 7) = "Certificado Valido"
        _arrValidacion(1, 8) = "Cadena Original Valida"
        _arrValidacion(1, 9) = "Sello Valido"
        _arrValidacion(1, 10) = "Comprobante Nuevo"
        _arrValidacion(1, 11) = "Validacion WS Sat"

        _arrValidacion(2, 0) = "-1"
        _arrValidacion(2, 1) = "-1"
        _arrValidacion(2, 2) = "-1"
        _arrValidacion(2, 3) = "-1"
        _arrValidacion(2, 4) = "-1"
        _arrValidacion(2, 5) = "-1"
        _arrValidacion(2, 6) = "-1"
        _arrValidacion(2, 7) = "-1"
        _arrValidacion(2, 8) = "-1"
        _arrValidacion(2, 9) = "-1"
        _arrValidacion(2, 10) = "-1"
        _arrValidacion(2, 11) = "-1"

    End Sub

    ''' <summary>
    ''' True when the lookup succeeds and COUNTRFC is not "0", and also when the lookup returns no
    ''' rows. An exception gives False with its message in _resultado.
    ''' </summary>
    Public Function validaRfcCliente()
        Try
            Dim tableCliente As New DataTable

            ' The lookup uses receiver, issuer and the session's usrTaxId. For versions other than
            ' 3.x, CargaVariables sets neither RFC.
            If Not DataAccess.getClienteByRfc(_strRfcReceptor, _strRfcEmisor, oStart.Session("usrTaxId"), tableCliente) Then
                _resultado = DataAccess._daError.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ")
                Return False
            End If

            If tableCliente.Rows.Count > 0 Then
                ' Only the first row is read, and COUNTRFC is compared as text against "0".
                If String.Equals(tableCliente.Rows(0).Item("COUNTRFC").ToString, "0") Then

                    _resultado = "No se tiene registrado el Cliente con el RFC: " & _strRfcReceptor
                    Return False
                End If
                Return True
            End If

        Catch ex As Exception
            _resultado = ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Stores the document through DataAccess.insCfd and keeps the new cfdid; the table filled by
    ''' the call is returned to the caller ByRef.
    ''' </summary>
    Function insCfd(ByRef table As DataTable) As Boolean
        Try

            _dbError = String.Empty
            Dim strStatus As String = String.Empty

            ' RechazoId 120-1 is stored as Cancelado; any other value is stored as Vigente.
            If _dllValidacion.RechazoId.Equals("120-1") Then
                strStatus = "Cancelado"
            Else
                strStatus = "Vigente"
            End If


            ' The stored XML is the cleaned text from CargaVariables, not the document handed to
            ' the validator.
            If Not DataAccess.insCfd(_strXMLo, _strEstatus, _dllValidacion.CadenaOriginal, strStatus, _dllValidacion.Version, table) Then
                _resultado = "Modulo:Guardar CFD<br><br>Descripcion:<br>" & DataAccess._daError.Replace("'", "")
                ' _dbError keeps the full module message, which validarXML appends to its own.
                _dbError = _resultado
                Return False
            End If

            If table.Rows.Count > 0 Then
                ' With several rows the last cfdid wins; with none, _cfdid keeps its previous
                ' value.
                For Each dr As DataRow In table.Rows
                    _cfdid = dr.Item("cfdid").ToString.Trim()
                Next
            End If

            Return True
        Catch ex As Exception
            _resultado = "Modulo:Guardar CFD<br><br>Descripcion:<br>" & ex.Message.Replace("'", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Emails the outcome of the last validarXML run. It sends an HTML body with file name,
    ''' reception time and the given resultado, plus a PDF rendered by a Crystal Reports template
    ''' from an XML of invoice data. A mail failure is logged and rewrites _resultado but still
    ''' returns True; only an exception returns False.
    ''' </summary>
    Function enviaCorreo(resultado As String) As Boolean

        Dim strDestino, strCopia, strCopiaOculta As String
        Dim strAsunto As String = String.Empty

        strDestino = String.Empty
        strCopia = String.Empty
        strCopiaOculta = String.Empty

        Dim mStrCuerpo As New System.Text.StringBuilder
        Dim mStrError As New System.Text.StringBuilder
        Dim mStrXML As New System.Text.StringBuilder

        ' Recipients come from the session and are passed to Mail.sendMail as they are.
        strDestino = oStart.Session("correo")
        strCopia = oStart.Session("cc")
        strCopiaOculta = oStart.Session("cco")

        ' CFDI subjects carry the UUID; older documents carry series and folio.
        If _boolCfdi Then
            strAsunto = "CFDI Web Fenbevia " & _strRfcEmisor & " " & _dllValidacion.Uuid
        Else
            strAsunto = "CFDI Web Fenbevia " & _strRfcEmisor & " " & _dllValidacion.Serie & " " & _dllValidacion.Folio
        End If

        Try

            ''''''' Estado de Cuenta '''''''''''''''''

            mStrCuerpo.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
            mStrCuerpo.Append("<tr><td width='150'><b>Nombre del Archivo</b></td><td>" & _strFileName & "</td></tr>")
            mStrCuerpo.Append("<tr><td width='150'><b>Fecha Recepcion</b></td><td>" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "</td></tr>")
            mStrCuerpo.Append("</table>")
            mStrCuerpo.Append("<br />")

            ''''''''''' Resultado '''''''''''''''''''
            mStrCuerpo.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
            mStrCuerpo.Append("<tr><td align='center' style='FONT-WEIGHT: bold; FONT-SIZE: 11px; COLOR: white; BACKGROUND-COLOR: brown; TEXT-ALIGN: left'><b>Resultado</b></td></tr>")

            mStrCuerpo.Append("<tr><td>" & resultado & "</td></tr>")

            mStrCuerpo.Append("</table>")
            mStrCuerpo.Append("<br />")

            '''''''''''''''' XML PDF '''''
            mStrXML.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
            mStrXML.Append("<Correo>")
            ' In the resultado attribute each <br> becomes |. Free-text values go through
            ' Funciones.limpiarAtributo, while values such as fecha and version are inserted as
            ' they come.
            mStrXML.Append("<Archivo nombre=""" & Funciones.limpiarAtributo(_strFileName) & """ fechaRecepcion=""" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & """ resultado=""" & Funciones.limpiarAtributo(resultado.Replace("<br>", "|")) & """/>")
            mStrXML.Append("<Emisor rfc=""" & Funciones.limpiarAtributo(_strRfcEmisor) & """ nombre=""" & Funciones.limpiarAtributo(_dllValidacion.NombreEmisor) & """/>")
            mStrXML.Append("<Receptor rfc=""" & Funciones.limpiarAtributo(_strRfcReceptor) & """ nombre=""" & Funciones.limpiarAtributo(_dllValidacion.NombreReceptor) & """/>")
            mStrXML.Append("<Comprobante serie=""" & Funciones.limpiarAtributo(_dllValidacion.Serie) & """ folio=""" & Funciones.limpiarAtributo(_dllValidacion.Folio) & """ fecha=""" & _dllValidacion.Fecha & """")
            mStrXML.Append(" version=""" & _dllValidacion.Version & """ digestion=""" & _dllValidacion.TipoEncriptacion & """")
            mStrXML.Append(" noCertificado=""" & _dllValidacion.NoCertificado & """ cadenaOriginal=""" & Funciones.limpiarAtributo(_dllValidacion.CadenaOriginal) & """  sello=""" & Funciones.limpiarAtributo(_dllValidacion.Sello) & """")
            If _boolCfdi Then
                ' Timbre attributes are added only for CFDI, so the report data contains them only
                ' then.
                mStrXML.Append(" noCertificadoSat=""" & _dllValidacion.NoCertificadoSat & """ uuid=""" & _dllValidacion.Uuid & """ fechaTimbrado=""" & _dllValidacion.FechaTimbrado & """ selloSat=""" & _dllValidacion.SelloSat & """")
            End If
            mStrXML.Append(" />")
            mStrXML.Append("</Correo>")

            Dim _dsReportParam As New DataSet
            Dim _rdMailParam As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim _stringXmlData As String = mStrXML.ToString()


            'Escribimos el XML en el archvio
            Dim _xmlMailParam As System.Xml.XmlReader = System.Xml.XmlReader.Create(New System.IO.StringReader(mStrXML.ToString()))

            Dim rutaPdfCorreo As String = String.Empty

            ' PathTemporal is concatenated directly, so it must end with a separator. Example:
            ' issuer ABC and UUID U1 give PathTemporal & "ABC_U1_correo.pdf"; without CFDI, series
            ' A and folio 10 give "ABC_A_10_correo.pdf".
            If _boolCfdi Then
                rutaPdfCorreo = System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & nombreArchivo(_strRfcEmisor) & "_" & nombreArchivo(_dllValidacion.Uuid) & "_correo.pdf"
            Else
                rutaPdfCorreo = System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & nombreArchivo(_strRfcEmisor) & "_" & nombreArchivo(_dllValidacion.Serie) & "_" & nombreArchivo(_dllValidacion.Folio) & "_correo.pdf"
            End If

            Try
                ' The Try/Finally closes and disposes the report even when loading or export
                ' throws; the exception then reaches the outer Catch.
                _rdMailParam.Load(System.Configuration.ConfigurationManager.AppSettings("RptMail"))
                _dsReportParam.ReadXml(_xmlMailParam)
                _rdMailParam.SetDataSource(_dsReportParam)
                _rdMailParam.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat, rutaPdfCorreo)
            Finally
                _rdMailParam.Close()
                _rdMailParam.Dispose()
            End Try
            _dsReportParam.Dispose()
            If Not Mail.sendMail(_strRfcEmisor, mStrCuerpo.ToString(), strAsunto, strDestino, strCopia, strCopiaOculta, True, rutaPdfCorreo) Then
                mStrError.Append("Modulo:Envia Correo<br><br>")
                mStrError.Append("Descripcion:<br>" & Mail._mailError & "<br>")
                _resultado = "Clase Correo " & mStrError.ToString()
                ' Log type 2 writes the correo_ file with the mail error now in _resultado.
                escribirLog(2)
            End If


            Return True
        Catch ex As Exception
            ' ex.ToString includes the stack trace, unlike the other handlers, which keep only
            ' Message.
            _resultado = "Valida CFD " & ex.ToString()
            escribirLog(2)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Writes a text log named after the issuer RFC and the current time. If the write fails, it
    ''' returns False and replaces _resultado.
    ''' </summary>
    Function escribirLog(Optional tipo As String = "1", Optional modulo As String = "prueba") As Boolean
        Dim strFecha, strHora As String

        Dim _strNombrearchivo As String = String.Empty
        strFecha = String.Empty
        strHora = String.Empty

        Try

            ''''''''''''''''''''''''''Creamos el log de la factura

            strFecha = DateTime.Now.ToString("yyyyMMdd")
            strHora = DateTime.Now.ToString("HHmmss")

            ' tipo 1 gives PathLogs & RFC_yyyyMMdd_HHmmss.txt, and tipo 2 adds a correo_ prefix.
            ' Any other tipo leaves the name empty, so the StreamWriter constructor throws and the
            ' Catch returns False.
            If tipo = "1" Then
                _strNombrearchivo = System.Configuration.ConfigurationManager.AppSettings("PathLogs") & nombreArchivo(_strRfcEmisor) & "_" & strFecha & "_" & strHora & ".txt"
            End If

            If tipo = "2" Then
                _strNombrearchivo = System.Configuration.ConfigurationManager.AppSettings("PathLogs") & "correo_" & nombreArchivo(_strRfcEmisor) & "_" & strFecha & "_" & strHora & ".txt"
            End If


            ' StreamWriter(path) overwrites an existing file, so two calls of the same tipo within
            ' one second keep only the second entry.
            Using objWriter As New System.IO.StreamWriter(_strNombrearchivo)

                objWriter.WriteLine(vbLf & "--------------------------------------------------------------------")
                objWriter.WriteLine(" Modulo:" & vbTab & modulo)
                objWriter.WriteLine(" Emisor:" & vbTab & _strRfcEmisor)
                objWriter.WriteLine(" Serie:" & vbTab & _dllValidacion.Serie)
                objWriter.WriteLine(" Folio:" & vbTab & _dllValidacion.Folio)
                objWriter.WriteLine(" Fecha:" & vbTab & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
                objWriter.WriteLine(vbLf & "--------------------------------------------------------------------" & vbCrLf)

                ' <br> tags in the message become line breaks in the log.
                objWriter.Write(_resultado.Replace("<br>", vbCrLf) & vbCrLf)

                If _dbError.Trim.Length > 0 Then
                    objWriter.Write(_dbError)
                End If

                objWriter.Flush()
                objWriter.Close()
            End Using


            Return True
        Catch ex As Exception
            _resultado = "Modulo:Validar XSD<br><br>Descripcion:<br>" & ex.Message().Replace("'", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces each character from Path.GetInvalidFileNameChars with an underscore, so "A/B"
    ''' becomes "A_B". Null or empty gives an empty string.
    ''' </summary>
    Private Function nombreArchivo(ByVal valor As String) As String
        If String.IsNullOrEmpty(valor) Then Return String.Empty
        For Each ch As Char In Path.GetInvalidFileNameChars()
            valor = valor.Replace(ch, "_"c)
        Next
        Return valor
    End Function

    Function validarWsSatMas() As Boolean


    End Function

    ''' <summary>
    ''' Asks the SAT's CFDI consultation service (the UrlWsSat setting) for the invoice's state and
    ''' leaves it in _resultado. True only when the state is "Vigente".
    ''' </summary>
    Public Function validarWsSat(ByRef _strVersion As String, ByRef strRfcEmisor As String, ByRef strRfcReceptor As String, ByRef _strTotal As String, ByRef _strUuid As String) As Boolean
        Try
            ' The expression carries issuer, receiver, total and UUID as query parameters.
            ' SecurityElement.Escape turns & into &amp; so the expression can sit inside the SOAP
            ' element.
            Dim expresion As String = "?re=" & strRfcEmisor & "&rr=" & strRfcReceptor & "&tt=" & _strTotal & "&id=" & _strUuid
            Dim soap As String = "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:tem=""http://tempuri.org/""><soapenv:Body><tem:Consulta><tem:expresionImpresa>" &
                System.Security.SecurityElement.Escape(expresion) & "</tem:expresionImpresa></tem:Consulta></soapenv:Body></soapenv:Envelope>"
            Using cliente As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                cliente.Headers.Add("Content-Type", "text/xml; charset=utf-8")
                cliente.Headers.Add("SOAPAction", "http://tempuri.org/IConsultaCFDIService/Consulta")
                ' With XmlResolver set to Nothing, the response parser fetches no external
                ' resources.
                Dim respuesta As New XmlDocument With {.XmlResolver = Nothing}
                respuesta.LoadXml(cliente.UploadString(System.Configuration.ConfigurationManager.AppSettings("UrlWsSat"), soap))
                ' local-name() finds Estado whatever namespace prefix the response uses. If the
                ' element is absent, InnerText on Nothing throws and the Catch puts that message
                ' in _resultado.
                _resultado = respuesta.SelectSingleNode("//*[local-name()='Estado']").InnerText
            End Using
            ' The comparison is case-sensitive.
            Return _resultado.Equals("Vigente")
        Catch ex As Exception
            _resultado = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Prepares the validator for one document: session filters, the parsed XML, version and RFCs,
    ''' the license, and flags from app settings. It returns False with _resultado set on the first
    ''' problem. An exception from a missing node, setting or session value is reported the same
    ''' way.
    ''' </summary>
    Public Function CargaVariables() As Boolean
        Try
            Dim table As New DataTable
            ' _strEstatus is set to 1 before anything can fail.
            _strEstatus = "1"

            ' usrRfc2 filters the receiver and usrRfc the issuer; a missing session value makes
            ' ToString throw.
            _dllValidacion.FiltrorfcReceptor = oStart.Session("usrRfc2").ToString.Trim()
            _dllValidacion.FiltrorfcEmisor = oStart.Session("usrRfc").ToString.Trim()

            '''''''''  Carga string XML     '''''

            Dim ind As Integer = _strXMLo.IndexOf("<")

            ' Anything before the first < is dropped, so "xx<cfdi:Comprobante" becomes
            ' "<cfdi:Comprobante". With no < at all, the text is kept as is and Load throws.
            If ind > 0 Then

                _strXMLo = _strXMLo.Substring(ind, _strXMLo.Length - ind)
            End If

            ' External entities and DTDs are not resolved.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(New System.IO.StringReader(_strXMLo))
            ' The validator gets the document parsed before limpiarXml, while _strXMLo is replaced
            ' by the cleaned text that insCfd later stores.
            _dllValidacion.Xml = xmlDoc
			_strXMLo = Funciones.limpiarXml(_strXMLo)

			' The appId check comes after parsing, so malformed XML is reported before a missing
			' appId.
			If String.IsNullOrEmpty(_strAppId) Then
				_resultado = "No se tiene un appId asignado a esta aplicacion favor de revisar"
				Return False
			End If

			_dllValidacion.AppId = _strAppId

            If Not boolGenericoRfc Then

                _dllValidacion.TCredito = Nothing

                ' The lower-case version attribute is tried first, then Version; without either,
                ' processing stops.
                If Not xmlDoc.DocumentElement.Attributes.GetNamedItem("version") Is Nothing Then

                    _strVersionCFDI = xmlDoc.DocumentElement.Attributes.GetNamedItem("version").Value

                ElseIf Not xmlDoc.DocumentElement.Attributes.GetNamedItem("Version") Is Nothing Then

                    _strVersionCFDI = xmlDoc.DocumentElement.Attributes.GetNamedItem("Version").Value
                Else
                    _resultado = "No se pudo leer la version del comprobante. Favor de validar"
                    Return False
                End If

                ' Major version 3 uses the cfd/3 namespace; minor 3 reads Rfc attributes, and
                ' other minors read rfc. For example, "3.3" splits into 3 and 3 and "3.2" into 3
                ' and 2, while a version without a dot throws on the second index.
                If _strVersionCFDI.Split(".")(0).Equals("3") Then

                    _boolCfdi = True
                    Dim ns As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                    ns.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
                    If _strVersionCFDI.Split(".")(1).Equals("3") Then
                        ' A missing Emisor or Receptor node makes Attributes throw, which ends in
                        ' the Catch.
                        strRfcLicencia = xmlDoc.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Emisor", ns).Attributes.GetNamedItem("Rfc").Value
                        _strRfcEmisor = xmlDoc.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Emisor", ns).Attributes.GetNamedItem("Rfc").Value
                        _strRfcReceptor = xmlDoc.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Receptor", ns).Attributes.GetNamedItem("Rfc").Value
                    Else
                        strRfcLicencia = xmlDoc.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Emisor", ns).Attributes.GetNamedItem("rfc").Value
                        _strRfcEmisor = xmlDoc.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Emisor", ns).Attributes.GetNamedItem("rfc").Value
                        _strRfcReceptor = xmlDoc.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Receptor", ns).Attributes.GetNamedItem("rfc").Value
                    End If

                Else
                    ' For versions other than 3.x, the license RFC is the receiver's, read without
                    ' a namespace, and _strRfcEmisor and _strRfcReceptor are not set.
                    strRfcLicencia = xmlDoc.DocumentElement.SelectSingleNode("/Comprobante/Receptor").Attributes.GetNamedItem("rfc").Value
                End If

            End If

            ' Zero rows set RechazoId 900-1; a failed query returns the data-access error.
            If DataAccess.getLiencia(strRfcLicencia, table) Then
                If table.Rows.Count > 0 Then
                    ' Column 301licencia of the first row is used.
                    _dllValidacion.Licencia = table.Rows(0).Item("301licencia").ToString().Trim()
                Else
                    _resultado = "No se encontro liencia valida para este RFC: " & strRfcLicencia & ""
                    _strRechazoId = "900-1"
                    Return False
                End If
            Else
                _resultado = "No se encontro liencia valida para este RFC: " & strRfcLicencia & ". <br>Descripción: <br>" & DataAccess._daError
                Return False
            End If



            ' Issuer validation needs an issuer filter; with one, it follows the validaEmisor
            ' setting, compared without regard to case.
            If String.IsNullOrEmpty(_dllValidacion.FiltrorfcEmisor) Then
                _dllValidacion.ValidaEmisor = False
            Else
                _dllValidacion.ValidaEmisor = System.Configuration.ConfigurationManager.AppSettings("validaEmisor").Trim().ToLower.Equals("true")
            End If


            ' Receiver validation is only switched off here, for that one session RFC; otherwise
            ' the validator keeps its current setting.
            If oStart.Session("usrRfc2").ToString.ToUpper.Equals("AAA010101AAA") Then
                _dllValidacion.ValidaReceptor = False
            End If


            ' A missing key makes Trim throw, which ends CargaVariables with the exception
            ' text.
            _dllValidacion.ValidaDuplicados = System.Configuration.ConfigurationManager.AppSettings("validaDuplicados").Trim().ToLower.Equals("true")
            _dllValidacion.ValidaCertificados = System.Configuration.ConfigurationManager.AppSettings("validaCertificados").Trim().ToLower.Equals("true")
            _dllValidacion.ValidaWsSat = System.Configuration.ConfigurationManager.AppSettings("validaWsSat").Trim().ToLower.Equals("true")
            ' Blacklist checking is set off on every call.
            _dllValidacion.ValidaListaNegraSat = False

            ' An escribirLog failure here would replace _resultado but would not stop
            ' CargaVariables.
            escribirLog("1", "_strPathEsquema")
            _dllValidacion.PathEsquema = _strPathEsquema
            escribirLog("1", "_strPathEsquema1")
            _dllValidacion.PathEstilos = _strPathEstilos
            _dllValidacion.SqlConexion = _strSqlConexion
            _dllValidacion.SqlTimeout = _strSqlTimeOut

            Return True
        Catch ex As Exception

            _resultado = ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Copies the validator's check table into _arrValidacion, first asking the validator to build
    ''' it when it has none. Both then refer to the same array object, so changes made through
    ''' either are visible in both.
    ''' </summary>
    Public Sub CargaArrayValidacion()
        If _dllValidacion.ArrValidacion Is Nothing Then

            _dllValidacion.ArregloValidaciones()
            _arrValidacion = _dllValidacion.ArrValidacion

        Else

            _arrValidacion = _dllValidacion.ArrValidacion

        End If
    End Sub

    ''' <summary>
    ''' Resets per-document fields. _strRfcEmisor, _strTipoComprobante, _strRechazoId, _cfdid and
    ''' the validator object are left untouched, so they keep the previous document's values until
    ''' overwritten.
    ''' </summary>
    Public Sub limpiarVariables()
        _arrValidacion = Nothing
        xmlDoc = New Xml.XmlDocument
        _resultado = String.Empty
        _strFileName = String.Empty
        _strXMLo = String.Empty
        _strEstatus = String.Empty
        _strRfcReceptor = String.Empty
        _boolCfdi = False
        _boolProceso = True
        _dbError = String.Empty
        strRfcLicencia = String.Empty
        _strXMLCorreo = String.Empty
        _strVersionCFDI = String.Empty
        strRfcLicencia = String.Empty

    End Sub


End Class
