' Stand-in for the SAT's CFDI consultation web service (ConsultaCFDIService), which cannot be
' reached from here: a small HTTP listener on 127.0.0.1 that answers the SOAP Consulta from a
' registry of CFDI UUIDs and states that it keeps. An unknown UUID is "No Encontrado".
'   POST /                                    SOAP Consulta with <expresionImpresa>?re=..&rr=..&tt=..&id=UUID</expresionImpresa>
'   GET  /registro?uuid=UUID&estado=Vigente   adds or changes a UUID's state in the registry
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module Program
    Private ReadOnly Registro As New Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Do
            Dim contexto As HttpListenerContext = listener.GetContext()
            Try
                Atiende(contexto)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            End Try
            contexto.Response.Close()
        Loop
    End Sub

    Private Sub Atiende(contexto As HttpListenerContext)
        Dim solicitud As HttpListenerRequest = contexto.Request
        Dim respuesta As String
        If solicitud.Url.AbsolutePath = "/registro" Then
            Registro(solicitud.QueryString("uuid")) = solicitud.QueryString("estado")
            respuesta = "ok"
        Else
            Dim cuerpo As String = New IO.StreamReader(solicitud.InputStream).ReadToEnd()
            Dim uuid As String = WebUtility.HtmlDecode(Regex.Match(cuerpo, "[?&;]id=([0-9A-Fa-f-]+)").Groups(1).Value)
            Dim estado As String = Nothing
            Dim codigo As String = "S - Comprobante obtenido satisfactoriamente."
            If Not Registro.TryGetValue(uuid, estado) Then
                estado = "No Encontrado"
                codigo = "N - 602: Comprobante no encontrado."
            End If
            respuesta = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><ConsultaResponse xmlns=""http://tempuri.org/"">" &
                "<ConsultaResult xmlns:a=""http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio"">" &
                "<a:CodigoEstatus>" & codigo & "</a:CodigoEstatus><a:Estado>" & estado & "</a:Estado></ConsultaResult></ConsultaResponse></s:Body></s:Envelope>"
            contexto.Response.ContentType = "text/xml; charset=utf-8"
        End If
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(respuesta)
        contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
