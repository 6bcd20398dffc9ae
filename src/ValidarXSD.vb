''' <summary>
''' Validates a serialized payment receipt (XmlCFDI, the XML text) against the schema file named by
''' the setting PathXsdPagos; a relative path is taken from the application folder.
''' </summary>
Public Class ValidarXSD
    Public XmlCFDI As String
    Private _resultado As String = String.Empty

    ''' <summary>
    ''' The validation messages of the last validaXsd, empty when the XML was valid.
    ''' </summary>
    Public ReadOnly Property Resultado As String
        Get
            Return _resultado
        End Get
    End Property

    ''' <summary>
    ''' True when XmlCFDI is well formed and valid against the schema.
    ''' </summary>
    Public Function validaXsd() As Boolean
        _resultado = String.Empty
        Try
            Dim settings As New Xml.XmlReaderSettings With {.ValidationType = Xml.ValidationType.Schema}
            settings.Schemas.Add(Nothing, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Configuration.ConfigurationManager.AppSettings("PathXsdPagos")))
            AddHandler settings.ValidationEventHandler, Sub(s, e) _resultado &= e.Message & " "
            Using reader = Xml.XmlReader.Create(New IO.StringReader(XmlCFDI), settings)
                While reader.Read()
                End While
            End Using
        Catch ex As Exception
            _resultado &= ex.Message
        End Try
        _resultado = _resultado.Trim
        Return _resultado.Length = 0
    End Function
End Class
