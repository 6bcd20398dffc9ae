''' <summary>
''' The application's version: shown on the pages and kept in the session at sign-in.
''' </summary>
Public Class Version
    Public ReadOnly Property Version As String
        Get
            Return "1.0.0"
        End Get
    End Property
End Class
