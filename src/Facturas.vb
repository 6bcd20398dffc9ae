''' <summary>
''' Holds one invoice row as text, with each field behind an Object-typed read/write property that
''' has no logic of its own. Anything assigned is converted to String, so reading it back gives a
''' String even if a number was stored, and unset properties read as empty strings. Issuer and
''' receiver data share the class: the unsuffixed NOMBRE and RFC map to the issuer fields, and the
''' names ending in 2 map to the receiver fields.
''' </summary>
Public Class Facturas
    ''' <summary>
    ''' Every backing field starts as String.Empty, so a getter returns Nothing only after Nothing
    ''' has been assigned.
    ''' </summary>
    Private _id As String = String.Empty
    Private _serie As String = String.Empty
    Private _folio As String = String.Empty
    Private _version As String = String.Empty
    Private _nombreEmisor As String = String.Empty
    Private _rfcEmisor As String = String.Empty
    Private _rfcReceptor As String = String.Empty
    Private _nombreReceptor As String = String.Empty
    Private _fecha As String = String.Empty
    Private _fecha2 As String = String.Empty
    Private _total As String = String.Empty
    Private _estatus As String = String.Empty
    Private _uuid As String = String.Empty
    Private _moneda As String = String.Empty
    Private _saldo As String = String.Empty
    Private _estatusSat As String = String.Empty
    Private _montoPagar As String = String.Empty
    Private _tipoCambioDr As String = String.Empty
    Private _aplicaMonto As String = String.Empty
    ''' <summary>
    ''' Backs ESTATUSID; the status, the SAT status and the status id each use their own field, and
    ''' setting one leaves the others unchanged.
    ''' </summary>
    Private _estatusId As String = String.Empty
    Private _parcialidad As String = String.Empty


    ''' <summary>
    ''' Object lets callers pass any value, for example an Integer from a data row. The setter
    ''' stores its string form, so 15 reads back as "15". DBNull.Value cannot be converted to
    ''' String, so assigning it throws InvalidCastException.
    ''' </summary>
    Property ID() As Object
        Get
            Return _id
        End Get
        Set(value As Object)
            _id = value
        End Set
    End Property

    Property SERIE() As Object
        Get
            Return _serie
        End Get
        Set(value As Object)
            _serie = value
        End Set
    End Property

    Property FOLIO() As Object
        Get
            Return _folio
        End Get
        Set(value As Object)
            _folio = value
        End Set
    End Property


    Property VERSION() As Object
        Get
            Return _version
        End Get
        Set(value As Object)
            _version = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the issuer's name in _nombreEmisor, not the receiver's.
    ''' </summary>
    Property NOMBRE() As Object
        Get
            Return _nombreEmisor
        End Get
        Set(value As Object)
            _nombreEmisor = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _rfcEmisor, the issuer field.
    ''' </summary>
    Property RFC() As Object
        Get
            Return _rfcEmisor
        End Get
        Set(value As Object)
            _rfcEmisor = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _rfcReceptor; the 2 suffix marks the receiver side.
    ''' </summary>
    Property RFC2() As Object
        Get
            Return _rfcReceptor
        End Get
        Set(value As Object)
            _rfcReceptor = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _nombreReceptor, the receiver counterpart of NOMBRE.
    ''' </summary>
    Property NOMBRE2() As Object
        Get
            Return _nombreReceptor
        End Get
        Set(value As Object)
            _nombreReceptor = value
        End Set
    End Property

    Property FECHA() As Object
        Get
            Return _fecha
        End Get
        Set(value As Object)
            _fecha = value
        End Set
    End Property

    Property FECHA2() As Object
        Get
            Return _fecha2
        End Get
        Set(value As Object)
            _fecha2 = value
        End Set
    End Property

    ''' <summary>
    ''' A number assigned here is converted to text with the current thread culture. After
    ''' desencriptar has run on the same thread, that culture uses "." for decimals, so 1234.5 is
    ''' stored as "1234.5".
    ''' </summary>
    Property TOTAL() As Object
        Get
            Return _total
        End Get
        Set(value As Object)
            _total = value
        End Set
    End Property

    Property ESTATUS() As Object
        Get
            Return _estatus
        End Get
        Set(value As Object)
            _estatus = value
        End Set
    End Property

    Property UUID() As Object
        Get
            Return _uuid
        End Get
        Set(value As Object)
            _uuid = value
        End Set
    End Property

    Property ESTATUSID() As Object
        Get
            Return _estatusId
        End Get
        Set(value As Object)
            _estatusId = value
        End Set
    End Property

    ''' <summary>
    ''' The property name ends in DR, but it reads and writes the plain _moneda field.
    ''' </summary>
    Property MONEDADR() As Object
        Get
            Return _moneda
        End Get
        Set(value As Object)
            _moneda = value
        End Set
    End Property

    Property SALDO() As Object
        Get
            Return _saldo
        End Get
        Set(value As Object)
            _saldo = value
        End Set
    End Property

    Property ESTATUSSAT() As Object
        Get
            Return _estatusSat
        End Get
        Set(value As Object)
            _estatusSat = value
        End Set
    End Property

    Property MONTOPAGAR() As Object
        Get
            Return _montoPagar
        End Get
        Set(value As Object)
            _montoPagar = value
        End Set
    End Property
    Property TIPOCAMBIODR() As Object
        Get
            Return _tipoCambioDr
        End Get
        Set(value As Object)
            _tipoCambioDr = value
        End Set
    End Property

    Property APLICAMONTO() As Object
        Get
            Return _aplicaMonto
        End Get
        Set(value As Object)
            _aplicaMonto = value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic resolves names without regard to case, so code in this language can also call
    ''' this member PARCIALIDAD.
    ''' </summary>
    Property parcialidad() As Object
        Get
            Return _parcialidad
        End Get
        Set(value As Object)
            _parcialidad = value
        End Set
    End Property

End Class
