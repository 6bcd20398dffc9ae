' Applies business rules that reject certain fiscal receipts. Callers set TipoComprobante and
' Complemento, call Validar, and on a False result read Resultado for a Spanish message. Validar
' first looks in the complement XML for payroll children, then checks the receipt type code, and
' stops at the first rejection. The three Protected fields carry the state between the setters,
' Validar and the reader.
Imports System
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Xml
''' <summary>
''' Clase para realizar validaciones comerciales
''' </summary>
Public Class ValidacionComercial
    ''' <summary>
    ''' Compared lower-cased in Validar; String.Empty matches none of the rejected codes, so an
    ''' unset type passes.
    ''' </summary>
    Protected strTipoComprobante As String = String.Empty
    ''' <summary>
    ''' Expected to be XML whose root element is Complemento in the CFDI namespace registered in
    ''' Validar; an empty value skips the complement check entirely.
    ''' </summary>
    Protected strComplemento As String = String.Empty
    ''' <summary>
    ''' Written only when Validar rejects or fails; a True result leaves whatever text an earlier
    ''' call stored.
    ''' </summary>
    Protected strResultado As String = String.Empty

    ''' <summary>
    ''' Tipo de comprobante: Ingreso, Egreso, Trsalado, Nómina
    ''' </summary>
    Public WriteOnly Property TipoComprobante
        Set(value)
            strTipoComprobante = value
        End Set
    End Property
    ''' <summary>
    ''' Tipo de Complemento que contiene el comprobante: no, nomina, nominas, bancario, etc
    ''' </summary>
    Public WriteOnly Property Complemento
        Set(value)
            strComplemento = value
        End Set
    End Property
    ''' <summary>
    ''' Resultado de la validación
    ''' </summary>
    Public ReadOnly Property Resultado
        Get
            Return strResultado
        End Get
    End Property

    ''' <summary>
    ''' Funcion que ejecuta las reglas comerciales
    ''' </summary>
    Public Function Validar() As Boolean
        Try
            'Si el nodo Complemento es Diferente de Nada 
            If Not String.IsNullOrEmpty(strComplemento) Then
                Dim xmlComplemento As New XmlDocument()
                xmlComplemento.LoadXml(strComplemento)
                Dim nsmgr As New XmlNamespaceManager(xmlComplemento.NameTable)
                nsmgr.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
                Dim nodeComplemento As XmlNode
                Dim listNode As XmlNodeList
                Dim node As XmlNode
                ' The XPath is evaluated from the document node, so only a root element named
                ' Complemento in that namespace matches.
                nodeComplemento = xmlComplemento.SelectSingleNode("cfdi:Complemento", nsmgr)
                If nodeComplemento.HasChildNodes Then
                    listNode = nodeComplemento.ChildNodes
                    For Each node In listNode
                        ' LocalName drops any prefix and ToLower makes the test case-insensitive,
                        ' so a prefixed Nomina and a plain nomina element both match.
                        Dim nameComplemento As String = node.LocalName.ToLower
                        If nameComplemento = "nomina" Then
                            strResultado = "El sistema no acepta comprobantes tipo egreso con Complemento de Nomina"
                            Return False
                        ElseIf nameComplemento = "nominas" Then
                            strResultado = "El sistema no acepta comprobantes tipo egreso con Complemento de Nomina"
                            Return False
                        End If
                    Next
                End If
            End If
            'Si el comprobante es de tipo de traslado
            If strTipoComprobante.ToLower.Equals("traslado") Then
                strResultado = "El sistema no acepta comprobantes tipo Traslado"
                Return False
            ElseIf strTipoComprobante.ToLower.Equals("t") Then
                strResultado = "El sistema no acepta comprobantes tipo Traslado"
                Return False
            ElseIf strTipoComprobante.ToLower.Equals("n") Then
                strResultado = "El sistema no acepta comprobantes tipo Nómina"
                Return False
            ElseIf strTipoComprobante.ToLower.Equals("p") Then
                strResultado = "El sistema no acepta comprobantes tipo Pago"
                Return False
            End If

            'Termina validaciones
            Return True
        Catch ex As Exception
            ' Any exception, for example malformed XML from LoadXml, is reported through Resultado
            ' instead of propagating to the caller.
            strResultado = ex.Message.Trim()
            Return False
        End Try
    End Function
End Class
