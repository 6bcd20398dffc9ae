''' <summary>
''' Holds one payment as strings. The properties are declared without a type, so they are Object,
''' and each setter converts the value into its String field. Every field starts empty except
''' estatusPago.
''' </summary>
Public Class Pagos
    ''' <summary>
    ''' Like every String field here except _fecha, this field keeps whatever the setter converts,
    ''' so a caller that sets Nothing leaves it Nothing rather than empty.
    ''' </summary>
    Private _noOperacion As String = String.Empty
    Public Property noOperacion
        Get
            ' The getter returns the String as an Object, so callers that compare or concatenate
            ' it rely on late binding or on their own conversion.
            Return _noOperacion
        End Get
        Set(ByVal Value)
            ' The Object value is converted to String implicitly, so numbers become their text
            ' form in the current culture and a value with no String conversion throws.
            _noOperacion = Value
        End Set
    End Property
    ''' <summary>
    ''' The property is declared above its backing field, which is legal because member order inside
    ''' a class has no effect.
    ''' </summary>
    Public Property fecha
        Get
            Return _fecha
        End Get
        Set(ByVal Value)
            ' Slashes are removed, so "1/2/3" is stored as "123". Replace is late-bound here, so
            ' the value must be a String; Nothing throws.
            _fecha = Value.Replace("/", "")
        End Set
    End Property
    ''' <summary>
    ''' Before any set, fecha returns this empty string, so slash removal applies only to values
    ''' that pass through the setter.
    ''' </summary>
    Private _fecha As String = String.Empty
    Private _moneda As String = String.Empty
    Public Property moneda
        Get
            Return _moneda
        End Get
        Set(ByVal Value)
            _moneda = Value
        End Set
    End Property
    Private _tipocambio As String = String.Empty
    Public Property tipoCambio
        Get
            Return _tipocambio
        End Get
        Set(ByVal Value)
            _tipocambio = Value
        End Set
    End Property
    Private _banco As String = String.Empty
    Public Property banco
        Get
            Return _banco
        End Get
        Set(ByVal Value)
            _banco = Value
        End Set
    End Property

    Private _cuentaBeneficiario As String = String.Empty
    Public Property cuentaBeneficiario
        Get
            Return _cuentaBeneficiario
        End Get
        Set(ByVal Value)
            _cuentaBeneficiario = Value
        End Set
    End Property
    Private _monto As String = String.Empty
    ''' <summary>
    ''' The amount is kept as text; setting the number 1500 stores "1500", and no numeric check is
    ''' made here.
    ''' </summary>
    Public Property monto
        Get
            Return _monto
        End Get
        Set(ByVal Value)
            _monto = Value
        End Set
    End Property
    Private _formaPago As String = String.Empty
    Public Property formaPago
        Get
            Return _formaPago
        End Get
        Set(ByVal Value)
            _formaPago = Value
        End Set
    End Property

    Private _nombrearchivo As String = String.Empty
    Public Property nombreArchivo
        Get
            Return _nombrearchivo
        End Get
        Set(ByVal Value)
            _nombrearchivo = Value
        End Set
    End Property
    Private _comentario As String = String.Empty
    Public Property comentario
        Get
            Return _comentario
        End Get
        Set(ByVal Value)
            _comentario = Value
        End Set
    End Property
    Private _bancoid As String = String.Empty
    Public Property bancoid
        Get
            Return _bancoid
        End Get
        Set(ByVal Value)
            _bancoid = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1, unlike the other fields. This is an Integer field, so the value given to the
    ''' setter must convert to a whole number.
    ''' </summary>
    Private _estatusPago As Integer = 1
    ''' <summary>
    ''' This property's getter returns a boxed Integer while every other getter returns a String, so
    ''' code that reads all the fields alike must allow for that.
    ''' </summary>
    Public Property estatusPago
        Get
            Return _estatusPago
        End Get
        Set(ByVal Value)
            ' Conversion to Integer happens here: "2" becomes 2, 2.5 rounds to even and becomes 2,
            ' 3.5 becomes 4, and text that is not a number throws an InvalidCastException.
            _estatusPago = Value
        End Set
    End Property


    Private _bancoEmisor As String = String.Empty
    Public Property bancoEmisor
        Get
            Return _bancoEmisor
        End Get
        Set(ByVal Value)
            _bancoEmisor = Value
        End Set
    End Property

    Private _rfcBancoEmisor As String = String.Empty
    Public Property rfcBancoEmisor
        Get
            Return _rfcBancoEmisor
        End Get
        Set(ByVal Value)
            _rfcBancoEmisor = Value
        End Set
    End Property

    Private _cuentaOrdenante As String = String.Empty
    Public Property cuentaOrdenante
        Get
            Return _cuentaOrdenante
        End Get
        Set(ByVal Value)
            _cuentaOrdenante = Value
        End Set
    End Property

    Private _rfcCuentaBen As String = String.Empty
    Public Property rfcCuentaBen
        Get
            Return _rfcCuentaBen
        End Get
        Set(ByVal Value)
            _rfcCuentaBen = Value
        End Set
    End Property
    'estos atributos son para el documento relacionado
    Private _tipoCambioDr As String = String.Empty
    ''' <summary>
    ''' Despite its name, this value is stored apart from tipoCambio; setting one never changes the
    ''' other.
    ''' </summary>
    Public Property tipoCambioDR
        Get
            Return _tipoCambioDr
        End Get
        Set(ByVal Value)
            _tipoCambioDr = Value
        End Set
    End Property
    Private _parcialidad As String = String.Empty
    Public Property parcialidad
        Get
            Return _parcialidad
        End Get
        Set(ByVal Value)
            _parcialidad = Value
        End Set
    End Property

    ''' <summary>
    ''' This field also starts empty and goes through the same implicit String conversion as the
    ''' other text fields.
    ''' </summary>
    Private _LlavePago As String = String.Empty
    Public Property LlavePago
        Get
            Return _LlavePago
        End Get
        Set(ByVal Value)
            ' Like every setter here except fecha's, the value is stored with no trimming or
            ' checks.
            _LlavePago = Value
        End Set
    End Property
End Class
