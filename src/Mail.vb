Imports System.Net.Mail

''' <summary>
''' Sends an HTML mail through the SMTP server of system.net/mailSettings in Web.config. Returns
''' False and leaves the reason in _mailError when it cannot.
''' </summary>
Public Class Mail
    Public _mailError As String = String.Empty

    Public Function sendMail(rfc As String, cuerpo As String, asunto As String, para As String, cc As String, cco As String, adjuntar As Boolean, Optional rutaAdjunto As String = "") As Boolean
        _mailError = String.Empty
        Try
            Using mensaje As New MailMessage()
                mensaje.To.Add(para)
                If Not String.IsNullOrEmpty(cc) Then mensaje.CC.Add(cc)
                If Not String.IsNullOrEmpty(cco) Then mensaje.Bcc.Add(cco)
                mensaje.Subject = asunto
                mensaje.Body = cuerpo
                mensaje.IsBodyHtml = True
                If adjuntar Then mensaje.Attachments.Add(New Attachment(rutaAdjunto))
                Using cliente As New SmtpClient()
                    cliente.Send(mensaje)
                End Using
            End Using
            Return True
        Catch ex As Exception
            _mailError = ex.Message
            Return False
        End Try
    End Function
End Class
