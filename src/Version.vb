''' <summary>
''' The application's version: Version is shown on the pages, h is kept in the session at sign-in.
''' </summary>
Public Class Version
    Public ReadOnly Property Version As String
        Get
            Return "1.0.0"
        End Get
    End Property

    Public ReadOnly Property h As String
        Get
            Return Version
        End Get
    End Property
End Class
