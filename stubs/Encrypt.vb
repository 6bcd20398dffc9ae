' Stand-in for the "encrypt" library (not served by any registry): AES text encryption with a
' key derived from a pass phrase and salt, and a plain-text error log.
Imports System.Security.Cryptography
Imports System.Text

Namespace encrypt
    Public Class encryption
        Private Shared Function Cifrador(passPhrase As String, saltValue As String, hashAlgorithm As String, passwordIterations As Integer, initVector As String, keySize As Integer) As RijndaelManaged
            Dim clave As New PasswordDeriveBytes(passPhrase, Encoding.ASCII.GetBytes(saltValue), hashAlgorithm, passwordIterations)
            Return New RijndaelManaged With {.Mode = CipherMode.CBC, .Key = clave.GetBytes(keySize \ 8), .IV = Encoding.ASCII.GetBytes(initVector)}
        End Function

        Public Shared Function Encrypt(plainText As String, passPhrase As String, saltValue As String, hashAlgorithm As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String
            Dim datos As Byte() = Encoding.UTF8.GetBytes(plainText)
            Using aes = Cifrador(passPhrase, saltValue, hashAlgorithm, passwordIterations, initVector, keySize)
                Return Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(datos, 0, datos.Length))
            End Using
        End Function

        Public Shared Function Decrypt(cipherText As String, passPhrase As String, saltValue As String, hashAlgorithm As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String
            Dim datos As Byte() = Convert.FromBase64String(cipherText)
            Using aes = Cifrador(passPhrase, saltValue, hashAlgorithm, passwordIterations, initVector, keySize)
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(datos, 0, datos.Length))
            End Using
        End Function
    End Class

    Public Class LogError
        Public Clase As String = String.Empty
        Public MetodoFuncion As String = String.Empty
        Public [Error] As String = String.Empty

        ''' <summary>Appends one line to PathLogs (an AppSettings folder) + log_yyyyMMdd.txt.</summary>
        Public Sub LogTxt()
            Dim carpeta As String = Configuration.ConfigurationManager.AppSettings("PathLogs")
            IO.File.AppendAllText(IO.Path.Combine(carpeta, "log_" & DateTime.Now.ToString("yyyyMMdd") & ".txt"),
                                  DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & vbTab & Clase & vbTab & MetodoFuncion & vbTab & [Error] & Environment.NewLine)
        End Sub
    End Class
End Namespace
