''' <summary>
''' Maps text codes to enum members through their XmlEnum names with GetEnum, and exposes error
''' details through read-only properties backed by private fields. Every error field starts empty
''' except the class name, which is fixed to this class's own name. strMsjError is a message
''' template with three placeholders.
''' </summary>
Public Class Enumeraciones
    Private strResultado As String = String.Empty
    Private strErrorCode As String = String.Empty
    Private strRechazoId As String = String.Empty
    Private strErrorMetodo As String = String.Empty
    Private strErrorClase As String = "Enumeraciones"
    Private boolProcess As Boolean = True
    ''' <summary>
    ''' Composite format with {0}, {1} and {2}; String.Format given fewer than three arguments
    ''' throws FormatException.
    ''' </summary>
    Private strMsjError As String = "el valor de la etiqueta es incorrecto " & Environment.NewLine & _
                                    "Etiqueta  {0} | {1} no es conforme a su catalogo {2}  "


    Public ReadOnly Property Resultado() As String
        Get
            Return strResultado
        End Get
    End Property

    Public ReadOnly Property ErrorCode() As String
        Get
            Return strErrorCode
        End Get
    End Property

    Public ReadOnly Property RechazoId() As String
        Get
            Return strRechazoId
        End Get
    End Property

    Public ReadOnly Property ErrorMetodo() As String
        Get
            Return strErrorMetodo
        End Get
    End Property

    Public ReadOnly Property ErrorClase() As String
        Get
            Return strErrorClase
        End Get
    End Property


    ''' <summary>
    ''' Finds the member of the enum T whose XmlEnum name (or, without one, its own name) is code.
    ''' </summary>
    Public Function GetEnum(Of T)(code As String, ByRef value As T) As Boolean
        ' On an enum, Public Or Static returns only the members, because the hidden value field is
        ' an instance field; when two members carry the same name, the first one returned wins.
        For Each member In GetType(T).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
            Dim xmlEnum = CType(Attribute.GetCustomAttribute(member, GetType(Xml.Serialization.XmlEnumAttribute)), Xml.Serialization.XmlEnumAttribute)
            ' An XmlEnum name replaces the member name for matching. For example, member Item1
            ' marked XmlEnum("01") matches "01" but no longer matches "Item1".
            If If(xmlEnum?.Name, member.Name) = code Then
                ' GetValue returns the member boxed, and the assignment converts it back to T.
                value = member.GetValue(Nothing)
                Return True
            End If
        Next
        ' When nothing matches, value keeps whatever the caller passed in.
        Return False
    End Function

End Class
