''' <summary>
''' Decrypts the connection string once, when the application starts.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        EncriptacionAES.ValidaCadenaBD()
    End Sub
End Class
