' Reads the encrypted connection string from the "cadena" app setting, decrypts it with AES and
' publishes the plain text through the shared sqlConexion field, or extends the shared error
' message when decryption fails. ValidaCadenaBD is the entry point: it passes the setting and a
' fixed application label to desencriptar. desencriptar derives a 256-bit key from that label,
' gets the IV from toByteArray and returns the plaintext through its ByRef argument. All state is
' shared, so sqlConexion only holds a value after a successful ValidaCadenaBD call.
Imports System.Security.Cryptography
Imports System.Configuration
Imports System.Text
Imports System.Globalization
Imports System.Threading

Public Class EncriptacionAES
    ''' <summary>
    ''' Holds the Base64 ciphertext read from configuration; each ValidaCadenaBD call overwrites it.
    ''' </summary>
    Public Shared sqlConexionEnc As String = String.Empty
    ''' <summary>
    ''' Stays empty until a call succeeds, and a later failed call does not clear it.
    ''' </summary>
    Public Shared sqlConexion As String = String.Empty
    ''' <summary>
    ''' A failed call appends the application name once.
    ''' </summary>
    Public Shared strResultado As String = "Error al desencriptar la conexion a la BD. tipo de aplicacion a usar "

    ''' <summary>
    ''' If the setting is missing, AppSettings gives Nothing, FromBase64String throws inside
    ''' desencriptar's Try, and this returns False.
    ''' </summary>
    Public Shared Function ValidaCadenaBD() As Boolean
        sqlConexionEnc = ConfigurationManager.AppSettings("cadena")
        Dim strType As String
        Dim bDESEnc As Boolean = True
        Dim stringDESCIFRADO As String = String.Empty
        Dim bRegresa As Boolean

        strType = "CFDI Web Fenbevia"
        bRegresa = desencriptar(sqlConexionEnc, strType, stringDESCIFRADO)

        If Not bRegresa Then
            If Not strResultado.EndsWith(strType) Then strResultado += strType
            Return False
        Else
            sqlConexion = stringDESCIFRADO
            Return True
        End If

    End Function

    ''' <summary>
    ''' The untyped parameters are Object, so the Replace calls bind late. desCadena is emptied
    ''' before any decoding, so a failure leaves it empty rather than half filled.
    ''' </summary>
    Private Shared Function desencriptar(ByVal cadena, ByVal aplicacion, ByRef desCadena) As Boolean
        Dim Key As Byte()
        Dim iv As Byte()

        Dim objAes As AesCryptoServiceProvider
        Dim objTransform As ICryptoTransform

        Dim bytesDatos As Byte()
        Dim bytesDatosNew As Byte()

        Try

            ' The es-MX culture with "." decimals and "," grouping stays on the calling thread
            ' after return and affects later formatting and parsing there.
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
            System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
            System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
            System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
            System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

            desCadena = String.Empty
            bytesDatos = Convert.FromBase64String(cadena)
            aplicacion = aplicacion.Replace(" ", "")
            aplicacion = aplicacion.Replace("CFDWeb", "")
            aplicacion = aplicacion.Replace("A", "4")
            aplicacion = aplicacion.Replace("E", "3")
            aplicacion = aplicacion.Replace("I", "1")
            aplicacion = aplicacion.Replace("O", "0")
            aplicacion = aplicacion.Replace("a", "4")
            aplicacion = aplicacion.Replace("e", "3")
            aplicacion = aplicacion.Replace("i", "1")
            aplicacion = aplicacion.Replace("o", "0")

            Dim relleno As Char = "$"
            ' PadRight fills with "$" up to 32 characters, so ASCII text gives 32 UTF-8 bytes, the
            ' length KeySize 256 expects. For example, "0l4" plus 29 "$" is 32 bytes. Longer or
            ' multi-byte text gives another length, and a length AES rejects makes the Key
            ' assignment throw, so the method returns False.
            Key = System.Text.Encoding.UTF8.GetBytes(aplicacion.PadRight(32, relleno))

            iv = toByteArray("00-00-00-00-00-00-00-00-00-00-00-00-00-00-00-00")

            objAes = New System.Security.Cryptography.AesCryptoServiceProvider()
            objAes.Mode = System.Security.Cryptography.CipherMode.CBC
            objAes.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            objAes.KeySize = 256
            objAes.Key = Key
            objAes.IV = iv

            objTransform = objAes.CreateDecryptor()

            ' Decrypts the whole buffer in one call and removes the PKCS7 padding. A wrong key or
            ' altered data usually fails the padding check and throws, which the Catch turns into
            ' False.
            bytesDatosNew = objTransform.TransformFinalBlock(bytesDatos, 0, bytesDatos.Length)
            desCadena = System.Text.Encoding.UTF8.GetString(bytesDatosNew)

            Return True

        Catch ex As Exception
            Return False
        Finally
            ' Finally runs after either Return. Objects not yet created are still Nothing, so the
            ' checks skip them.
            If objTransform IsNot Nothing Then objTransform.Dispose()
            If objAes IsNot Nothing Then objAes.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Splits dash-separated hex and parses each piece in base 16; for example, "0A-FF" gives {10,
    ''' 255}. A piece that is not valid hex throws.
    ''' </summary>
    Private Shared Function toByteArray(ByVal hexString As String) As Byte()
        Dim returnBytes As Byte() = New Byte(hexString.Split("-"c).Length - 1) {}
        For i As Integer = 0 To hexString.Split("-"c).Length - 1
            returnBytes(i) = Convert.ToByte(hexString.Split("-"c)(i), 16)
        Next
        Return returnBytes
    End Function
End Class
