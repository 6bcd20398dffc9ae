Imports System.Net
Imports System.Net.Http

''' <summary>
''' A browser session against the running application (run.sh test starts it on 127.0.0.1:8080):
''' it keeps the session cookie and posts forms to remote.aspx as the pages do.
''' </summary>
Public Class Web
    Public Shared ReadOnly Base As String = "http://127.0.0.1:8080/"
    Public ReadOnly Cookies As New CookieContainer()
    Public ReadOnly Client As HttpClient

    Public Sub New()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False})
        Abre("Start.aspx")
    End Sub

    Public Function Abre(pagina As String) As HttpResponseMessage
        Return Client.GetAsync(Base & pagina).Result
    End Function

    Public Function Texto(pagina As String) As String
        Return Abre(pagina).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the fields (name, value, name, value ...) to remote.aspx?opcion=op.</summary>
    Public Function Envia(op As String, ParamArray campos As String()) As String
        Dim datos As New MultipartFormDataContent()
        For i As Integer = 0 To campos.Length - 1 Step 2
            datos.Add(New StringContent(campos(i + 1)), campos(i))
        Next
        Return Client.PostAsync(Base & "remote.aspx?opcion=" & op, datos).Result.Content.ReadAsStringAsync().Result
    End Function
    ''' <summary>
    ''' Creates a user through insUsuario (permiso "1" administrator, "2" customer, "3" accounts
    ''' receivable) with a name of its own, and signs in with it.
    ''' </summary>
    Public Shared Function Usuario(permiso As String, Optional rfcE As String = "", Optional rfcR As String = "") As Web
        Dim web As New Web()
        Dim nombre As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 10)
        web.Envia("insUsuario", "usrName", nombre, "usrNombre", "Prueba " & nombre, "usrPass", "secreta", "usrPassConf", "secreta", "usrCorreo", nombre & "@localhost",
                  "usrFRFC", rfcE, "usrFRFCR", rfcR, "usrPermiso", permiso, "usrTaxId", "")
        web.Nombre = nombre
        web.Envia("login", "user", nombre, "pass", "secreta")
        Return web
    End Function

    ''' <summary>Posts the fields and one file (field campo, file name nombre) as app.js sends it: application/octet-stream.</summary>
    Public Function EnviaArchivo(op As String, campo As String, nombre As String, archivo As Byte(), ParamArray campos As String()) As String
        Dim datos As New MultipartFormDataContent()
        For i As Integer = 0 To campos.Length - 1 Step 2
            datos.Add(New StringContent(campos(i + 1)), campos(i))
        Next
        Dim contenido As New ByteArrayContent(archivo)
        contenido.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("form-data") With {.Name = campo, .FileName = """" & nombre & """"}
        contenido.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
        datos.Add(contenido)
        Return Client.PostAsync(Base & "remote.aspx?opcion=" & op, datos).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Runs SQL in the application's database through psql and returns what it prints.</summary>
    Public Shared Function Sql(texto As String) As String
        Dim psql = Process.Start(New ProcessStartInfo("psql", "-h 127.0.0.1 -p 5433 -U postgres -d cfdi -Atq -v ON_ERROR_STOP=1") With
                                 {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        psql.StandardInput.Write(texto) : psql.StandardInput.Close()
        Dim salida = psql.StandardOutput.ReadToEnd().Trim()
        psql.WaitForExit()
        Return salida
    End Function

    Private Shared ReadOnly Azar As New Random()

    ''' <summary>A new RFC in the format the code checks (four letters, a date, three characters).</summary>
    Public Shared Function Rfc() As String
        SyncLock Azar
            Return New String(Enumerable.Range(0, 4).Select(Function(i) ChrW(65 + Azar.Next(26))).ToArray()) & "010101AB1"
        End SyncLock
    End Function

    Public Nombre As String
End Class
