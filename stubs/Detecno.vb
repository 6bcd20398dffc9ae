' Plain stand-in for the CFDI validation library CfdiDetecno (not served by any registry). It reads
' from the given Xml the values the application shows; its licence check cannot verify a licence,
' so Comprobante_Validar always refuses with a licence message.
Imports System.Xml

Namespace CfdiDetecno.Clases
    Public Class Detecno
        Public Xml As XmlDocument
        Public AppId, Licencia, FiltrorfcEmisor, FiltrorfcReceptor, PathEsquema, PathEstilos, SqlConexion, SqlTimeout As String
        Public TCredito As Object
        Public ValidaEmisor, ValidaReceptor, ValidaDuplicados, ValidaCertificados, ValidaWsSat, ValidaListaNegraSat As Boolean
        Public ArrValidacion(,) As String
        Public Resultado As String = String.Empty
        Public EstatusId As String = String.Empty
        Public RechazoId As String = String.Empty
        Public ReadOnly VersionDll As String = "Stand-in"
        Public ReadOnly TipoEncriptacion As String = "SHA-256"

        Private Function Valor(ruta As String, ParamArray atributos As String()) As String
            If Xml Is Nothing Then Return String.Empty
            Dim nodo As XmlNode = Xml.SelectSingleNode(ruta)
            If nodo Is Nothing Then Return String.Empty
            For Each atributo As String In atributos
                If nodo.Attributes(atributo) IsNot Nothing Then Return nodo.Attributes(atributo).Value
            Next
            Return String.Empty
        End Function

        Public ReadOnly Property Version As String
            Get
                Return Valor("/*", "Version", "version")
            End Get
        End Property
        Public ReadOnly Property Serie As String
            Get
                Return Valor("/*", "Serie", "serie")
            End Get
        End Property
        Public ReadOnly Property Folio As String
            Get
                Return Valor("/*", "Folio", "folio")
            End Get
        End Property
        Public ReadOnly Property Fecha As String
            Get
                Return Valor("/*", "Fecha", "fecha")
            End Get
        End Property
        Public ReadOnly Property NoCertificado As String
            Get
                Return Valor("/*", "NoCertificado", "noCertificado")
            End Get
        End Property
        Public ReadOnly Property Sello As String
            Get
                Return Valor("/*", "Sello", "sello")
            End Get
        End Property
        Public ReadOnly Property TipoComprobante As String
            Get
                Return Valor("/*", "TipoDeComprobante", "tipoDeComprobante")
            End Get
        End Property
        Public ReadOnly Property NombreEmisor As String
            Get
                Return Valor("/*/*[local-name()='Emisor']", "Nombre", "nombre")
            End Get
        End Property
        Public ReadOnly Property NombreReceptor As String
            Get
                Return Valor("/*/*[local-name()='Receptor']", "Nombre", "nombre")
            End Get
        End Property
        Public ReadOnly Property Uuid As String
            Get
                Return Valor("//*[local-name()='TimbreFiscalDigital']", "UUID")
            End Get
        End Property
        Public ReadOnly Property FechaTimbrado As String
            Get
                Return Valor("//*[local-name()='TimbreFiscalDigital']", "FechaTimbrado")
            End Get
        End Property
        Public ReadOnly Property NoCertificadoSat As String
            Get
                Return Valor("//*[local-name()='TimbreFiscalDigital']", "NoCertificadoSAT", "noCertificadoSAT")
            End Get
        End Property
        Public ReadOnly Property SelloSat As String
            Get
                Return Valor("//*[local-name()='TimbreFiscalDigital']", "SelloSAT", "selloSAT")
            End Get
        End Property
        Public ReadOnly Property CadenaOriginal As String
            Get
                Return String.Empty
            End Get
        End Property
        Public ReadOnly Property Complemento As String
            Get
                Dim nodo As XmlNode = If(Xml Is Nothing, Nothing, Xml.SelectSingleNode("/*/*[local-name()='Complemento']"))
                Return If(nodo Is Nothing, String.Empty, nodo.OuterXml)
            End Get
        End Property

        ''' <summary>The licence cannot be verified here, so every invoice is refused.</summary>
        Public Function Comprobante_Validar() As Boolean
            Resultado = "No se pudo verificar la licencia " & Licencia & " para la aplicacion " & AppId
            RechazoId = "900-2"
            EstatusId = "7"
            Return False
        End Function

        Public Sub ArregloValidaciones()
            ArrValidacion = New String(1, 0) {{"900"}, {"Licencia"}}
        End Sub
    End Class
End Namespace
