' Stand-in for the "dataBase" library (not served by any registry): runs a stored procedure
' through System.Data.SqlClient and keeps the last error in _dbError.
Imports System.Data.SqlClient

Namespace dataBase
    Public Class dataBase
        Public _dbError As String = String.Empty

        Private Function Comando(conexion As SqlConnection, sp As String, parametros As SqlParameter(), timeout As Integer) As SqlCommand
            Dim cmd As New SqlCommand(sp, conexion) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = timeout}
            cmd.Parameters.AddRange(parametros)
            Return cmd
        End Function

        ''' <summary>Runs the procedure; True when it ran without error.</summary>
        Public Function SqlExecuteSp(cadena As String, sp As String, parametros As SqlParameter(), timeout As Integer) As Boolean
            Return Ejecuta(cadena, sp, parametros, timeout, Nothing)
        End Function

        ''' <summary>Runs the procedure and fills dt with its first result set.</summary>
        Public Function SqlExecuteSp(cadena As String, sp As String, parametros As SqlParameter(), timeout As Integer, dt As DataTable) As Boolean
            Return Ejecuta(cadena, sp, parametros, timeout, Sub(a) a.Fill(dt))
        End Function

        ''' <summary>Runs the procedure and fills ds with one table per result set.</summary>
        Public Function SqlExecuteSp(cadena As String, sp As String, parametros As SqlParameter(), timeout As Integer, ds As DataSet) As Boolean
            Return Ejecuta(cadena, sp, parametros, timeout, Sub(a) a.Fill(ds))
        End Function

        Private Function Ejecuta(cadena As String, sp As String, parametros As SqlParameter(), timeout As Integer, llenar As Action(Of SqlDataAdapter)) As Boolean
            _dbError = String.Empty
            Try
                Using cn As New SqlConnection(cadena)
                    cn.Open()
                    Using cmd As SqlCommand = Comando(cn, sp, parametros, timeout)
                        If llenar Is Nothing Then
                            cmd.ExecuteNonQuery()
                        Else
                            llenar(New SqlDataAdapter(cmd))
                        End If
                        cmd.Parameters.Clear()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                _dbError = ex.Message
                Return False
            End Try
        End Function
    End Class
End Namespace
