' Builds an in-memory CFDI 3.3 payment receipt (tipoDeComprobante P) with a Pagos 1.0 complement
' from a DataTable of payment rows and a few values set through write-only properties. The caller
' assigns the table through Pagos and the other properties, then calls Mapeo. Mapeo replaces the
' Comprobante passed ByRef and fills a fixed header, one zero-valued concept and control data. It
' then adds one Pago or DoctoRelacionado per row, depending on the table's name. Application
' settings choose test RFCs and which DatosExtraCFD fields carry a status flag and the payment id.
' On a rule violation or exception Mapeo returns False with a message in _strError; otherwise
' ArrSaldos holds each row's remaining balance.
Imports System.Xml
Imports System.Configuration
Imports System.Data.SqlClient
Imports SerializacionCfdi33
Imports SerializacionCfdi33.Comprobante33.Catalogos
Imports SerializacionCfdi33.Comprobante33.Catalogos.TipoComprobante
Imports SerializacionCfdi33.Comprobante33.Catalogos.FormaPago
Imports SerializacionCfdi33.Comprobante33.Catalogos.MetodoPago
Imports SerializacionCfdi33.Comprobante33.Catalogos.TipoRelacion
Imports SerializacionCfdi33.Comprobante33.Catalogos.RegimenFiscal
Imports SerializacionCfdi33.Comprobante33.Catalogos.Pais
Imports SerializacionCfdi33.Comprobante33.Catalogos.UsoCFDI
Imports SerializacionCfdi33.Comprobante33.Catalogos.ClaveUnidad
Imports SerializacionCfdi33.Comprobante33.Catalogos.Moneda
Imports SerializacionCfdi33.Comprobante33.Catalogos.Impuesto
Imports SerializacionCfdi33.Comprobante33.Catalogos.TasaOCuota
Imports SerializacionCfdi33.Comprobante33.Catalogos.TipoFactor
Imports SerializacionCfdi33.Comprobante33
Imports Ionic.Zip
Imports System.DateTime
Imports System.Xml.Serialization

Public Class GeneraCFDI
    'Enumeraciones
    Private EnumTipoComprobante As c_TipoDeComprobante
    ''' <summary>
    ''' Mapeo passes several of these fields as the second argument of Enums.GetEnum, and copies one
    ''' into the comprobante only when that call returns True: EnumRegimen, EnumFormaPago,
    ''' EnumMoneda, EnumPagosMoneda and EnumMetodoPago.
    ''' </summary>
    Private EnumFormaPago As c_FormaPago
    Private EnumMetodoPago As c_MetodoPago
    Private EnumTipoRelacion As c_TipoRelacion
    Private EnumRegimen As c_RegimenFiscal
    Private EnumPais As c_Pais
    Private EnumUsoCfdi As c_UsoCFDI
    Private EnumClaveUnidad As c_ClaveUnidad
    Private EnumMoneda As c_Moneda
    'Enumeraciones Pagos
    Private EnumPagosMetodoPago As c_MetodoPago
    Private EnumPagosFormaPago As c_FormaPago
    Private EnumPagosMoneda As c_Moneda
    Private EnumPagosImpuesto As c_Impuesto
    Private EnumPagosTasaOCuota As c_TasaOCuota 'c_TasaOCuota
    Private EnumPagosTipoFactor As c_TipoFactor 'c_TipoFactor

    'Propiedades generales
    Private _strSerie As String = String.Empty
    Private _strFolio As String = String.Empty
    Private _strLugarExpedicion As String = String.Empty
    Private _strUUIDRelacionado As String = String.Empty
    Private _strNombreEmisor As String = String.Empty
    Private _strRegimenFiscal As String = String.Empty
    Private _strRfcReceptor As String = String.Empty
    Private _strNombreReceptor As String = String.Empty
    Private _strUsoCfdi As String = String.Empty
    Private _decSubTotal As Decimal
    Private _strMoneda As String = String.Empty
    Private _decTotal As Decimal
    Private _strImporteLetra As String = String.Empty
    Private _intCfdi As Integer = 1
    Private _intEstatusId As Integer = 1
    Private _intEstatusIdImpresion As Integer = 0
    Private _intEstatusIdCorreo As Integer = 0
    Private _intEstatusIdArchivo As Integer = 0
    Private _intRechazoId As Integer = 0
    Private _intAddendaId As Integer = 0
    Private _strPathImpresion As String = String.Empty
    Private _strCorreo As String = String.Empty
    Private _intFormatoImpresion As Integer = 0
    Private _intFormatoCorreo As Integer = 0
    Private _intFormatoWeb As Integer = 0
    Private _intComplementoId As Integer = 24

    'Propiedades pagos
    Private _strPVersionPagos As String = String.Empty
    ''' <summary>
    ''' Mapeo copies this to fechaPago of every Pago it creates; if PFechaPago was never set, each
    ''' Pago gets Date's default value.
    ''' </summary>
    Private _dtPFechaPago As Date
    Private _strPFormaPago As String = String.Empty
    Private _strPMoneda As String = String.Empty
    Private _decPTipoCambio As Decimal
    Private _decPMonto As Decimal
    Private _strPNumOperacion As String = String.Empty
    Private _intOrdenadorPago As Integer = 0
    Private _strRfcCtaOrd As String = String.Empty
    Private _strNomBancoOrdExt As String = String.Empty
    Private _strCtaOrdenante As String = String.Empty
    Private _strRfcEmisorCtaBen As String = String.Empty
    Private _strCtaBeneficiario As String = String.Empty

    'DOctoRelacionado
    Private _strPIdDocumentoDR As String = String.Empty
    Private _strPMonedaDR As String = String.Empty
    Private _strPTipoCambioDR As String = String.Empty
    Private _strPMetodoDePagoDR As String = String.Empty
    Private _strPNumParcialidadDR As String = String.Empty
    Private _strPImpSaldoAntDR As String = String.Empty
    Private _strPImpPagadoDR As String = String.Empty
    Private _strPImpSaldoInsolutoDR As String = String.Empty
    Private _strTipoCambioDR As String = String.Empty

    ''' <summary>
    ''' Mapeo writes a message here before returning False, but never clears it at the start, so a
    ''' message from an earlier call can remain after a True result; read it only after a False
    ''' return.
    ''' </summary>
    Public _strError As String = String.Empty
    ''' <summary>
    ''' Mapeo re-dimensions this to one slot per table row on each call, so results from a previous
    ''' call are discarded.
    ''' </summary>
    Private _arrSaldos() As String
    ''' <summary>
    ''' The table name selects the layout Mapeo builds: "PAGOSaFACTURA" gives one Pago per row,
    ''' "FACTURASaPAGO" gives one Pago with one related document per row, and any other name gives
    ''' one Pago with one document, all read from row 0.
    ''' </summary>
    Private dtPagos As New DataTable

    ''' <summary>
    ''' Declared without a type, so callers receive Object; after a successful Mapeo it holds the
    ''' balances as strings, one per row.
    ''' </summary>
    ReadOnly Property ArrSaldos()
        Get
            Return _arrSaldos
        End Get
    End Property
    ''' <summary>
    ''' Mapeo reads columns by name (SERIE, LUGAREXP, RFCEMISOR, REGIMENF, FORMATOPDF, CORREO,
    ''' METODODEPAGO, MONEDA, IMPORTEPAGO, the *DR columns and others), and a missing column throws
    ''' ArgumentException inside its Try; the table must have at least one row.
    ''' </summary>
    WriteOnly Property Pagos()
        Set(value)
            dtPagos = value
        End Set
    End Property
    WriteOnly Property Serie()
        Set(value)
            _strSerie = value
        End Set
    End Property
    ''' <summary>
    ''' Mapeo copies this into the comprobante's folio only when it is not empty.
    ''' </summary>
    WriteOnly Property Folio()
        Set(value)
            _strFolio = value
        End Set
    End Property
    WriteOnly Property LugarExpedicion()
        Set(value)
            _strLugarExpedicion = value
        End Set
    End Property
    ''' <summary>
    ''' Used as the issuer name as given; the issuer RFC and tax regime come from row 0 of the table
    ''' instead.
    ''' </summary>
    WriteOnly Property NombreEmisor()
        Set(value)
            _strNombreEmisor = value
        End Set
    End Property
    WriteOnly Property RegimenFiscal()
        Set(value)
            _strRegimenFiscal = value
        End Set
    End Property
    ''' <summary>
    ''' Used as the receiver RFC only when the ambientePruebas setting is False; in test mode Mapeo
    ''' writes a fixed RFC.
    ''' </summary>
    WriteOnly Property RfcReceptor()
        Set(value)
            _strRfcReceptor = value
        End Set
    End Property
    WriteOnly Property NombreReceptor()
        Set(value)
            _strNombreReceptor = value
        End Set
    End Property
    WriteOnly Property UsoCfdi()
        Set(value)
            _strUsoCfdi = value
        End Set
    End Property
    WriteOnly Property SubTotal()
        Set(value)
            _decSubTotal = value
        End Set
    End Property
    ''' <summary>
    ''' Mapeo overwrites this field with each row's MONEDA value while building Pagos, so a value
    ''' set here does not reach the comprobante.
    ''' </summary>
    WriteOnly Property Moneda()
        Set(value)
            _strMoneda = value
        End Set
    End Property
    WriteOnly Property Total()
        Set(value)
            _decTotal = value
        End Set
    End Property
    WriteOnly Property ImporteLetra()
        Set(value)
            _strImporteLetra = value
        End Set
    End Property

    WriteOnly Property CFDI()
        Set(value)
            _intCfdi = value
        End Set
    End Property
    WriteOnly Property EstatusId()
        Set(value)
            _intEstatusId = value
        End Set
    End Property
    WriteOnly Property EstatusIdImpresion()
        Set(value)
            _intEstatusIdImpresion = value
        End Set
    End Property
    WriteOnly Property EstatusIdCorreo()
        Set(value)
            _intEstatusIdCorreo = value
        End Set
    End Property
    WriteOnly Property EstatusIdArchivo()
        Set(value)
            _intEstatusIdArchivo = value
        End Set
    End Property
    WriteOnly Property RechazoId()
        Set(value)
            _intRechazoId = value
        End Set
    End Property
    WriteOnly Property AddendaId()
        Set(value)
            _intAddendaId = value
        End Set
    End Property
    WriteOnly Property PathImpresion()
        Set(value)
            _strPathImpresion = value
        End Set
    End Property
    WriteOnly Property Correo()
        Set(value)
            _strCorreo = value
        End Set
    End Property

    WriteOnly Property FormatoImpresion()
        Set(value)
            _intFormatoImpresion = value
        End Set
    End Property
    WriteOnly Property FormatoCorreo()
        Set(value)
            _intFormatoCorreo = value
        End Set
    End Property
    WriteOnly Property FormatoWeb()
        Set(value)
            _intFormatoWeb = value
        End Set
    End Property
    WriteOnly Property ComplementoId()
        Set(value)
            _intComplementoId = value
        End Set
    End Property

    WriteOnly Property PVersionPagos()
        Set(value)
            _strPVersionPagos = value
        End Set
    End Property
    WriteOnly Property PFechaPago()
        Set(value)
            _dtPFechaPago = value
        End Set
    End Property
    WriteOnly Property PFormaPago()
        Set(value)
            _strPFormaPago = value
        End Set
    End Property
    WriteOnly Property PMoneda()
        Set(value)
            _strPMoneda = value
        End Set
    End Property
    WriteOnly Property PTipoCambio()
        Set(value)
            _decPTipoCambio = value
        End Set
    End Property
    WriteOnly Property PMonto()
        Set(value)
            _decPMonto = value
        End Set
    End Property
    WriteOnly Property PNumOperacion()
        Set(value)
            _strPNumOperacion = value
        End Set
    End Property
    WriteOnly Property OrdenadorPago()
        Set(value)
            _intOrdenadorPago = value
        End Set
    End Property
    WriteOnly Property RFCCtaOrd()
        Set(value)
            _strRfcCtaOrd = value
        End Set
    End Property
    WriteOnly Property NomBancoOrdExt()
        Set(value)
            _strNomBancoOrdExt = value
        End Set
    End Property
    WriteOnly Property CtaOrdenante()
        Set(value)
            _strCtaOrdenante = value
        End Set
    End Property
    WriteOnly Property RFCEmisorCtaBen()
        Set(value)
            _strRfcEmisorCtaBen = value
        End Set
    End Property
    WriteOnly Property CtaBeneficiario()
        Set(value)
            _strCtaBeneficiario = value
        End Set
    End Property

    'Info de doctos relacionados
    WriteOnly Property MonedaDR()
        Set(value)
            _strPMonedaDR = value
        End Set
    End Property
    WriteOnly Property TipoCambioDR()
        Set(value)
            _strPTipoCambioDR = value
        End Set
    End Property
    WriteOnly Property MetodoDePagoDR()
        Set(value)
            _strPMetodoDePagoDR = value
        End Set
    End Property
    WriteOnly Property NumParcialidadDR()
        Set(value)
            _strPNumParcialidadDR = value
        End Set
    End Property
    WriteOnly Property ImpSaldoAntDR()
        Set(value)
            _strPImpSaldoAntDR = value
        End Set
    End Property
    WriteOnly Property ImpPagadoDR()
        Set(value)
            _strPImpPagadoDR = value
        End Set
    End Property
    WriteOnly Property ImpSaldoInsolutoDR()
        Set(value)
            _strPImpSaldoInsolutoDR = value
        End Set
    End Property
    ''' <summary>
    ''' When not empty, Mapeo adds a single CfdiRelacionado with this UUID and relation type "03";
    ''' when empty, no CfdiRelacionados node is created.
    ''' </summary>
    WriteOnly Property UUIDRelacionado()
        Set(value)
            _strUUIDRelacionado = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the comprobante was fully built, and False after the first failed
    ''' validation or any exception inside the Try. xml is ByRef and always replaced by a new
    ''' object, so a partly filled comprobante is still returned on failure. pagoId is only copied
    ''' into a DatosExtraCFD field.
    ''' </summary>
    Public Function Mapeo(ByRef xml As Comprobante, ByRef pagoId As String) As Boolean
        Dim dao As New DataAccess
        Dim decimalDR As Integer
        Dim decimalP As Integer = 0
        Dim blnRespuesta As Boolean
        ' These three settings are read before the Try, so a missing key makes .Trim or .ToLower
        ' throw to the caller instead of setting _strError.
        Dim spoolPagos As String = ConfigurationManager.AppSettings("pathSpoolPagos").Trim
        ' Lower-casing lets the setting name its field in any case, e.g. "Extra7" matches the
        ' "extra7" case below.
        Dim estatusPago As String = ConfigurationManager.AppSettings("ExtraEstatusPago").ToLower
        Dim idPago As String = ConfigurationManager.AppSettings("ExtraIdPago").ToLower
        Dim Enums As New Enumeraciones

        Dim objFunciones As New Funciones
        Dim intDecimnales As Integer
        ' The new comprobante and its Emisor, Receptor, Conceptos and Totales are created before
        ' the Try, so the caller gets this skeleton even when a later step fails.
        xml = New Comprobante()
        xml.Emisor = New Comprobante33.ComprobanteEmisor
        xml.Receptor = New Comprobante33.ComprobanteReceptor

        'Conceptos
        ReDim xml.Conceptos(0)
        xml.Totales = New Comprobante33.ComprobanteTotales
        ' For an empty table this gives an empty array (upper bound -1); the Rows(0) reads inside
        ' the Try then throw and Mapeo returns False.
        ReDim _arrSaldos(dtPagos.Rows.Count - 1)

        Try
            Dim ambientePruebas As Boolean
            Dim TotalTraslados As Double
            xml.version = "3.3"

            'Datos generales
            If Not String.IsNullOrEmpty(dtPagos.Rows(0)("SERIE").ToString.Trim) Then xml.serie = dtPagos.Rows(0)("SERIE").ToString.Trim
            If Not String.IsNullOrEmpty(_strFolio) Then xml.folio = _strFolio
            ' Formatting to whole seconds and parsing back drops the fractional seconds of Now, so
            ' the stored date has none.
            xml.fecha = CDate(System.DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"))
            xml.tipoDeComprobante = c_TipoDeComprobante.P
            xml.lugarExpedicion = dtPagos.Rows(0)("LUGAREXP").ToString.Trim
            ' Only one related CFDI is supported, always with ordenador 1.
            If Not String.IsNullOrEmpty(_strUUIDRelacionado) Then
                xml.CfdiRelacionados = New Comprobante33.ComprobanteCfdiRelacionados
                xml.CfdiRelacionados.tipoRelacion = "03"
                ReDim xml.CfdiRelacionados.CfdiRelacionado(0)
                xml.CfdiRelacionados.CfdiRelacionado(0) = New Comprobante33.ComprobanteCfdiRelacionadosCfdiRelacionado()
                xml.CfdiRelacionados.CfdiRelacionado(0).uuid = _strUUIDRelacionado
                xml.CfdiRelacionados.CfdiRelacionado(0).ordenadorSpecified = True
                xml.CfdiRelacionados.CfdiRelacionado(0).ordenador = CInt("1")
            End If

            'Emisor
            ambientePruebas = ConfigurationManager.AppSettings("ambientePruebas")
            ' In test mode both issuer and receiver RFCs are fixed literals, ignoring the table
            ' and RfcReceptor.
            If ambientePruebas Then xml.Emisor.rfc = "AAA010101AAA" Else xml.Emisor.rfc = dtPagos.Rows(0)("RFCEMISOR").ToString
            xml.Emisor.nombre = _strNombreEmisor
            ' If GetEnum returns False for the REGIMENF text, regimenFiscal is left unset on the
            ' issuer.
            If Enums.GetEnum(Of c_RegimenFiscal)(dtPagos.Rows(0)("REGIMENF").ToString.Trim, EnumRegimen) Then xml.Emisor.regimenFiscal = EnumRegimen

            'Receptor
            If ambientePruebas Then xml.Receptor.rfc = "CARR861127SB0" Else xml.Receptor.rfc = _strRfcReceptor
            xml.Receptor.nombre = _strNombreReceptor
            ' The CFDI use is always P01, regardless of UsoCfdi.
            xml.Receptor.usoCfdi = c_UsoCFDI.P01

            'Conceptos
            xml.Conceptos(0) = New Comprobante33.ComprobanteConcepto
            xml.Conceptos(0).claveProdServ = "84111506"
            xml.Conceptos(0).cantidad = 1
            xml.Conceptos(0).claveUnidad = c_ClaveUnidad.ACT
            xml.Conceptos(0).descripcion = "Pago"
            xml.Conceptos(0).valorUnitario = 0
            xml.Conceptos(0).importe = 0
            xml.Conceptos(0).ordenador = 1
            xml.Conceptos(0).nivel = 1
            xml.Conceptos(0).padre = 0

            ' Totals are always zero in currency XXX, matching the zero-valued concept above.
            xml.Totales.subTotal = 0
            xml.Totales.moneda = c_Moneda.XXX
            xml.Totales.total = 0

            xml.DatosExtraCFD = New Comprobante33.ComprobanteDatosExtraCFD
            ' The ExtraEstatusPago setting names which of extra1 to extra50 receives "1"; any
            ' other value sets none of them.
            Select Case estatusPago
                Case "extra1"
                    xml.DatosExtraCFD.extra1 = "1"
                Case "extra2"
                    xml.DatosExtraCFD.extra2 = "1"
                Case "extra3"
                    xml.DatosExtraCFD.extra3 = "1"
                Case "extra4"
                    xml.DatosExtraCFD.extra4 = "1"
                Case "extra5"
                    xml.DatosExtraCFD.extra5 = "1"
                Case "extra6"
                    xml.DatosExtraCFD.extra6 = "1"
                Case "extra7"
                    xml.DatosExtraCFD.extra7 = "1"
                Case "extra8"
                    xml.DatosExtraCFD.extra8 = "1"
                Case "extra9"
                    xml.DatosExtraCFD.extra9 = "1"
                Case "extra10"
                    xml.DatosExtraCFD.extra10 = "1"
                Case "extra11"
                    xml.DatosExtraCFD.extra11 = "1"
                Case "extra12"
                    xml.DatosExtraCFD.extra12 = "1"
                Case "extra13"
                    xml.DatosExtraCFD.extra13 = "1"
                Case "extra14"
                    xml.DatosExtraCFD.extra14 = "1"
                Case "extra15"
                    xml.DatosExtraCFD.extra15 = "1"
                Case "extra16"
                    xml.DatosExtraCFD.extra16 = "1"
                Case "extra17"
                    xml.DatosExtraCFD.extra17 = "1"
                Case "extra18"
                    xml.DatosExtraCFD.extra18 = "1"
                Case "extra19"
                    xml.DatosExtraCFD.extra19 = "1"
                Case "extra20"
                    xml.DatosExtraCFD.extra20 = "1"
                Case "extra21"
                    xml.DatosExtraCFD.extra21 = "1"
                Case "extra22"
                    xml.DatosExtraCFD.extra22 = "1"
                Case "extra23"
                    xml.DatosExtraCFD.extra23 = "1"
                Case "extra24"
                    xml.DatosExtraCFD.extra24 = "1"
                Case "extra25"
                    xml.DatosExtraCFD.extra25 = "1"
                Case "extra26"
                    xml.DatosExtraCFD.extra26 = "1"
                Case "extra27"
                    xml.DatosExtraCFD.extra27 = "1"
                Case "extra28"
                    xml.DatosExtraCFD.extra28 = "1"
                Case "extra29"
                    xml.DatosExtraCFD.extra29 = "1"
                Case "extra30"
                    xml.DatosExtraCFD.extra30 = "1"
                Case "extra31"
                    xml.DatosExtraCFD.extra31 = "1"
                Case "extra32"
                    xml.DatosExtraCFD.extra32 = "1"
                Case "extra33"
                    xml.DatosExtraCFD.extra33 = "1"
                Case "extra34"
                    xml.DatosExtraCFD.extra34 = "1"
                Case "extra35"
                    xml.DatosExtraCFD.extra35 = "1"
                Case "extra36"
                    xml.DatosExtraCFD.extra36 = "1"
                Case "extra37"
                    xml.DatosExtraCFD.extra37 = "1"
                Case "extra38"
                    xml.DatosExtraCFD.extra38 = "1"
                Case "extra39"
                    xml.DatosExtraCFD.extra39 = "1"
                Case "extra40"
                    xml.DatosExtraCFD.extra40 = "1"
                Case "extra41"
                    xml.DatosExtraCFD.extra41 = "1"
                Case "extra42"
                    xml.DatosExtraCFD.extra42 = "1"
                Case "extra43"
                    xml.DatosExtraCFD.extra43 = "1"
                Case "extra44"
                    xml.DatosExtraCFD.extra44 = "1"
                Case "extra45"
                    xml.DatosExtraCFD.extra45 = "1"
                Case "extra46"
                    xml.DatosExtraCFD.extra46 = "1"
                Case "extra47"
                    xml.DatosExtraCFD.extra47 = "1"
                Case "extra48"
                    xml.DatosExtraCFD.extra48 = "1"
                Case "extra49"
                    xml.DatosExtraCFD.extra49 = "1"
                Case "extra50"
                    xml.DatosExtraCFD.extra50 = "1"
                Case Else
            End Select
            ' Runs after the status switch, so if both settings name the same field, pagoId
            ' replaces the "1"; e.g. both set to "extra3" leaves extra3 = pagoId.
            Select Case idPago
                Case "extra1"
                    xml.DatosExtraCFD.extra1 = pagoId
                Case "extra2"
                    xml.DatosExtraCFD.extra2 = pagoId
                Case "extra3"
                    xml.DatosExtraCFD.extra3 = pagoId
                Case "extra4"
                    xml.DatosExtraCFD.extra4 = pagoId
                Case "extra5"
                    xml.DatosExtraCFD.extra5 = pagoId
                Case "extra6"
                    xml.DatosExtraCFD.extra6 = pagoId
                Case "extra7"
                    xml.DatosExtraCFD.extra7 = pagoId
                Case "extra8"
                    xml.DatosExtraCFD.extra8 = pagoId
                Case "extra9"
                    xml.DatosExtraCFD.extra9 = pagoId
                Case "extra10"
                    xml.DatosExtraCFD.extra10 = pagoId
                Case "extra11"
                    xml.DatosExtraCFD.extra11 = pagoId
                Case "extra12"
                    xml.DatosExtraCFD.extra12 = pagoId
                Case "extra13"
                    xml.DatosExtraCFD.extra13 = pagoId
                Case "extra14"
                    xml.DatosExtraCFD.extra14 = pagoId
                Case "extra15"
                    xml.DatosExtraCFD.extra15 = pagoId
                Case "extra16"
                    xml.DatosExtraCFD.extra16 = pagoId
                Case "extra17"
                    xml.DatosExtraCFD.extra17 = pagoId
                Case "extra18"
                    xml.DatosExtraCFD.extra18 = pagoId
                Case "extra19"
                    xml.DatosExtraCFD.extra19 = pagoId
                Case "extra20"
                    xml.DatosExtraCFD.extra20 = pagoId
                Case "extra21"
                    xml.DatosExtraCFD.extra21 = pagoId
                Case "extra22"
                    xml.DatosExtraCFD.extra22 = pagoId
                Case "extra23"
                    xml.DatosExtraCFD.extra23 = pagoId
                Case "extra24"
                    xml.DatosExtraCFD.extra24 = pagoId
                Case "extra25"
                    xml.DatosExtraCFD.extra25 = pagoId
                Case "extra26"
                    xml.DatosExtraCFD.extra26 = pagoId
                Case "extra27"
                    xml.DatosExtraCFD.extra27 = pagoId
                Case "extra28"
                    xml.DatosExtraCFD.extra28 = pagoId
                Case "extra29"
                    xml.DatosExtraCFD.extra29 = pagoId
                Case "extra30"
                    xml.DatosExtraCFD.extra30 = pagoId
                Case "extra31"
                    xml.DatosExtraCFD.extra31 = pagoId
                Case "extra32"
                    xml.DatosExtraCFD.extra32 = pagoId
                Case "extra33"
                    xml.DatosExtraCFD.extra33 = pagoId
                Case "extra34"
                    xml.DatosExtraCFD.extra34 = pagoId
                Case "extra35"
                    xml.DatosExtraCFD.extra35 = pagoId
                Case "extra36"
                    xml.DatosExtraCFD.extra36 = pagoId
                Case "extra37"
                    xml.DatosExtraCFD.extra37 = pagoId
                Case "extra38"
                    xml.DatosExtraCFD.extra38 = pagoId
                Case "extra39"
                    xml.DatosExtraCFD.extra39 = pagoId
                Case "extra40"
                    xml.DatosExtraCFD.extra40 = pagoId
                Case "extra41"
                    xml.DatosExtraCFD.extra41 = pagoId
                Case "extra42"
                    xml.DatosExtraCFD.extra42 = pagoId
                Case "extra43"
                    xml.DatosExtraCFD.extra43 = pagoId
                Case "extra44"
                    xml.DatosExtraCFD.extra44 = pagoId
                Case "extra45"
                    xml.DatosExtraCFD.extra45 = pagoId
                Case "extra46"
                    xml.DatosExtraCFD.extra46 = pagoId
                Case "extra47"
                    xml.DatosExtraCFD.extra47 = pagoId
                Case "extra48"
                    xml.DatosExtraCFD.extra48 = pagoId
                Case "extra49"
                    xml.DatosExtraCFD.extra49 = pagoId
                Case "extra50"
                    xml.DatosExtraCFD.extra50 = pagoId

                Case Else
            End Select


            ' Control values are fixed here (cfdId 8, complementoId 24, all statuses 1) rather
            ' than taken from the matching properties of this class.
            xml.Control = New Comprobante33.ComprobanteControl
            xml.Control.addendaId = 0
            xml.Control.addendaIdSpecified = True
            xml.Control.cfdId = 8
            xml.Control.complementoId = 24
            xml.Control.estatusId = 1
            xml.Control.estatusIdArchivo = 1
            xml.Control.estatusIdCorreo = 1
            xml.Control.estatusIdImpresion = 1
            ' All three print formats take the same FORMATOPDF value from row 0.
            xml.Control.formatoCorreo = dtPagos.Rows(0)("FORMATOPDF").ToString.Trim
            xml.Control.formatoImpresion = dtPagos.Rows(0)("FORMATOPDF").ToString.Trim
            xml.Control.formatoWeb = dtPagos.Rows(0)("FORMATOPDF").ToString.Trim
            xml.Control.rechazoId = 0
            xml.Control.correo = dtPagos.Rows(0)("CORREO").ToString.Trim

            xml.Complementos = New Comprobante33.ComprobanteComplementos

            xml.Complementos.Pagos = New Comprobante33.ComprobanteComplementosPagos
            xml.Complementos.Pagos.version = "1.0"
            ' Only "PAGOSaFACTURA" creates one Pago per row; every other table name creates a
            ' single Pago built from row 0.
            If dtPagos.TableName.Equals("PAGOSaFACTURA") Then
                ReDim xml.Complementos.Pagos.Pago(dtPagos.Rows.Count - 1)
            Else
                ReDim xml.Complementos.Pagos.Pago(0)
            End If

            ' i is both the Pago index and the table row for Pago-level columns; with a single
            ' Pago only row 0 supplies them.
            For i = 0 To xml.Complementos.Pagos.Pago.Length - 1
                xml.Complementos.Pagos.Pago(i) = New Comprobante33.ComprobanteComplementosPagosPago
                xml.Complementos.Pagos.Pago(i).fechaPago = _dtPFechaPago
                Dim totalImpuestosRetenidos As Double = 0
                ' The METODODEPAGO column supplies the payment form; when GetEnum returns False,
                ' formaDePagoP keeps its default value and the bank fields below depend on that
                ' value.
                If Enums.GetEnum(Of c_FormaPago)(dtPagos.Rows(i)("METODODEPAGO").ToString, EnumFormaPago) Then
                    If EnumFormaPago.Equals(c_FormaPago.PorDefinir) Then
                        _strError = "El valor registrado debe ser diferente de 99. Validación: CRP201"
                        Return False
                    End If
                    xml.Complementos.Pagos.Pago(i).formaDePagoP = EnumFormaPago
                End If
                ' The check against "XXX" is on the raw column text and is case-sensitive, and it
                ' runs only when GetEnum returns True.
                _strMoneda = dtPagos.Rows(i)("MONEDA").ToString
                If Enums.GetEnum(Of c_Moneda)(_strMoneda, EnumMoneda) Then
                    If _strMoneda.Equals("XXX") Then
                        _strError = "El campo MonedaP debe ser distinto de XXX. Validación: CRP202"
                        Return False
                    End If
                    xml.Complementos.Pagos.Pago(i).monedaP = EnumMoneda
                End If
                objFunciones.getDecimales(xml.Complementos.Pagos.Pago(i).monedaP.ToString, decimalP) ' Obtener los decimales configurados de la moneda

                Dim TipoCambio As Double = 0
                If Not String.IsNullOrEmpty(dtPagos.Rows(i)("TIPODECAMBIO").ToString) Then TipoCambio = Convert.ToDouble(dtPagos.Rows(i)("TIPODECAMBIO").ToString)
                ' For MXN a positive rate fails with CRP204; for any other currency the rate is
                ' written as read, including 0 when the column was empty.
                If xml.Complementos.Pagos.Pago(i).monedaP.ToString.Equals("MXN") Then
                    If TipoCambio > 0 Then
                        _strError = "El campo TipoCambioP no se debe registrar.  Validación: CRP204."
                        Return False
                    End If
                Else
                    xml.Complementos.Pagos.Pago(i).tipoCambioP = TipoCambio
                    xml.Complementos.Pagos.Pago(i).tipoCambioPSpecified = True
                End If

                Dim dblMontoP As Double = 0
                ' TryParse leaves dblMontoP at 0 when the text is empty or not a number, so such a
                ' row yields a zero amount instead of an error.
                Double.TryParse(dtPagos.Rows(i)("IMPORTEPAGO").ToString, dblMontoP)
                ' Math.Round here uses banker's rounding; with decimalP = 2, 1234.567 becomes
                ' 1234.57 and 0.125 becomes 0.12.
                dblMontoP = Math.Round(dblMontoP, decimalP)
                xml.Complementos.Pagos.Pago(i).monto = dblMontoP

                ' The emptiness test trims, but the stored operation number keeps its original
                ' surrounding spaces.
                If Not String.IsNullOrEmpty(dtPagos.Rows(i)("NOOPERACION").ToString.Trim) Then xml.Complementos.Pagos.Pago(i).numOperacion = dtPagos.Rows(i)("NOOPERACION").ToString

                ' Ordering-account and beneficiary fields are filled only for these payment forms;
                ' for other forms such as cash they are never set.
                Select Case xml.Complementos.Pagos.Pago(i).formaDePagoP
                    Case c_FormaPago.Cheque, c_FormaPago.TransferenciaElectrónicaDeFondos, c_FormaPago.TarjetaCrédito, c_FormaPago.MonederoElectrónico, c_FormaPago.DineroElectrónico, c_FormaPago.TarjetaDébito, c_FormaPago.TarjetaServicios, c_FormaPago.PorDefinir
                        ' A DataRow indexer returns DBNull rather than Nothing for empty cells,
                        ' and DBNull.ToString gives "", so the inner IsNullOrEmpty test is what
                        ' skips blank cells.
                        If dtPagos.Rows(i)("RFCBANCOE") IsNot Nothing Then
                            ' Only the ordering bank RFC is trimmed; the other bank fields are
                            ' stored as read.
                            If Not String.IsNullOrEmpty(dtPagos.Rows(i)("RFCBANCOE").ToString) Then xml.Complementos.Pagos.Pago(i).rfcEmisorCtaOrd = dtPagos.Rows(i)("RFCBANCOE").ToString.Trim
                        End If
                        If Not dtPagos.Rows(i)("BANCOEMISOR") Is Nothing Then
                            If Not String.IsNullOrEmpty(dtPagos.Rows(i)("BANCOEMISOR").ToString) Then xml.Complementos.Pagos.Pago(i).nomBancoOrdExt = dtPagos.Rows(i)("BANCOEMISOR").ToString
                        End If
                        If dtPagos.Rows(i)("CUENTAORDENANTE") IsNot Nothing Then
                            If Not String.IsNullOrEmpty(dtPagos.Rows(i)("CUENTAORDENANTE").ToString) Then xml.Complementos.Pagos.Pago(i).ctaOrdenante = dtPagos.Rows(i)("CUENTAORDENANTE").ToString
                        End If
                        If dtPagos.Rows(i)("RFCBEN") IsNot Nothing Then
                            If Not String.IsNullOrEmpty(dtPagos.Rows(i)("RFCBEN").ToString) Then xml.Complementos.Pagos.Pago(i).rfcEmisorCtaBen = dtPagos.Rows(i)("RFCBEN").ToString
                        End If
                        If dtPagos.Rows(i)("CUENTABEN") IsNot Nothing Then
                            If Not String.IsNullOrEmpty(dtPagos.Rows(i)("CUENTABEN").ToString) Then xml.Complementos.Pagos.Pago(i).ctaBeneficiario = dtPagos.Rows(i)("CUENTABEN").ToString
                        End If
                End Select
                ' Pagos are numbered from 1; each of its related documents gets the same
                ' ordenadorPago so the two can be matched.
                xml.Complementos.Pagos.Pago(i).ordenadorPago = (i + 1)

                ' With "FACTURASaPAGO" there is one Pago (i = 0), so rows 0 to Count-1 become its
                ' documents and i + ii never passes the last row.
                If dtPagos.TableName.Equals("FACTURASaPAGO") Then
                    ReDim xml.Complementos.Pagos.Pago(i).DoctoRelacionado(dtPagos.Rows.Count - 1)
                Else
                    ReDim xml.Complementos.Pagos.Pago(i).DoctoRelacionado(0)
                End If
                Dim dblImpPagado As Double
                ' Related document columns are read from row i + ii: each row of the one Pago of
                ' "FACTURASaPAGO", or the Pago's own row when each Pago has one document.
                For ii = 0 To xml.Complementos.Pagos.Pago(i).DoctoRelacionado.Length - 1

                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii) = New Comprobante33.ComprobanteComplementosPagosPagoDoctoRelacionado

                    ' Series and folio of the paid document are optional and set only when the
                    ' cell is non-empty.
                    If dtPagos.Rows(i + ii)("SERIEDR") IsNot Nothing Then
                        If Not String.IsNullOrEmpty(dtPagos.Rows(i + ii)("SERIEDR").ToString) Then xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).serie = dtPagos.Rows(i + ii)("SERIEDR").ToString
                    End If
                    If dtPagos.Rows(i + ii)("FOLIODR") IsNot Nothing Then
                        If Not String.IsNullOrEmpty(dtPagos.Rows(i + ii)("FOLIODR").ToString) Then xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).folio = dtPagos.Rows(i + ii)("FOLIODR").ToString
                    End If
                    ' The UUID is copied without any emptiness check, so a blank cell gives an
                    ' empty idDocumento.
                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).idDocumento = dtPagos.Rows(i + ii)("UUIDDR").ToString
                    ' This check runs before the enum lookup, so "XXX" is rejected even when
                    ' GetEnum would accept it.
                    If dtPagos.Rows(i + ii)("MONEDADR").ToString.Equals("XXX") Then
                        _strError = "El atributo MonedaP debe ser diferente de XXX. Validación CRP217"
                        Return False
                    End If

                    Dim moneda As String
                    moneda = dtPagos.Rows(i + ii)("MONEDADR").ToString
                    ' If GetEnum returns False, monedaDR keeps its default value, and that default
                    ' then drives the decimals and exchange-rate logic below.
                    If Enums.GetEnum(Of c_Moneda)(moneda, EnumPagosMoneda) Then
                        xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).monedaDR = EnumPagosMoneda
                    End If
                    ' decimalDR, as left by getDecimales for the document's currency, is the
                    ' number of digits used to round the paid amount.
                    objFunciones.getDecimales(xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).monedaDR.ToString, decimalDR)
                    ' A document exchange rate is written only when the document's currency
                    ' differs from the payment's; when they match, tipoCambioDR stays unspecified.
                    If xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).monedaDR <> xml.Complementos.Pagos.Pago(i).monedaP Then
                        ' A payment in USD for an MXN document gets tipoCambioDR = 1 without
                        ' reading the TIPOCAMBIODR column.
                        If xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).monedaDR.ToString.Equals("MXN") Or xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).monedaDR.ToString.Equals("MN") Then
                            xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).tipoCambioDR = 1
                            xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).tipoCambioDRSpecified = True
                        Else
                            ' The shared field is overwritten on every iteration, so after Mapeo
                            ' it holds the text from the last document that needed a rate.
                            _strTipoCambioDR = dtPagos.Rows(i + ii)("TIPOCAMBIODR").ToString
                            If String.IsNullOrEmpty(_strTipoCambioDR) Then
                                _strError = "El campo TipoCambioDR se encuentra vacio."
                                Return False
                            End If
                            ' Converted with the current culture; e.g. "18.5" gives 18.5 where the
                            ' decimal separator is a period, and non-numeric text throws into the
                            ' Catch.
                            Dim valorCambio As Double = Convert.ToDouble(_strTipoCambioDR)
                            xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).tipoCambioDR = valorCambio
                            xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).tipoCambioDRSpecified = True
                        End If
                    End If
                    Dim metodo As String
                    metodo = dtPagos.Rows(i + ii)("METODOPAGODR").ToString
                    ' The document's payment method is left unset when GetEnum returns False for
                    ' the METODOPAGODR text.
                    If Enums.GetEnum(Of c_MetodoPago)(metodo, EnumMetodoPago) Then
                        xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).metodoDePagoDR = EnumMetodoPago
                    End If


                    Double.TryParse(dtPagos.Rows(i + ii)("MONTOAPAGAR").ToString.Trim, dblImpPagado)
                    dblImpPagado = Convert.ToDouble(dtPagos.Rows(i + ii)("MONTOAPAGAR").ToString.Trim)
                    ' Rounding uses the document currency's decimals, e.g. 400.456 with decimalDR
                    ' = 2 gives 400.46.
                    dblImpPagado = Math.Round(dblImpPagado, decimalDR)
                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impPagado = dblImpPagado
                    ' A zero or negative paid amount is stored but not flagged as specified, so it
                    ' is left out when the Specified flag is honoured on serialization.
                    If xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impPagado > 0 Then
                        xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impPagadoSpecified = True
                    End If


                    ' "0" or an empty cell becomes installment "1"; any other text must parse as
                    ' an Int16.
                    If dtPagos.Rows(i + ii)("PARCIALIDAD").ToString.Equals("0") Or String.IsNullOrEmpty(dtPagos.Rows(i + ii)("PARCIALIDAD").ToString) Then
                        xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).numParcialidad = "1"
                    Else
                        Dim numParcialidad As Integer
                        ' Convert.ToInt16 accepts values up to 32767 and drops leading zeros, e.g.
                        ' "03" is stored as "3"; larger or non-numeric text throws into the Catch.
                        numParcialidad = Convert.ToInt16(dtPagos.Rows(i + ii)("PARCIALIDAD").ToString)
                        xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).numParcialidad = numParcialidad.ToString
                    End If

                    ' CDec throws on empty or non-numeric text, so a missing previous balance ends
                    ' in the Catch rather than in the CRP221 message.
                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impSaldoAnt = CDec(dtPagos.Rows(i + ii)("IMPSALDOANT").ToString)
                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impSaldoAntSpecified = True
                    ' Only the previous balance must be positive; a paid amount larger than it is
                    ' not rejected and gives a negative remaining balance.
                    If xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impSaldoAnt <= 0 Then
                        _strError = "El campo ImpSaldoAnt debe mayor a cero. Validación: CRP221"
                        Return False
                    End If
                    ' Remaining balance = previous balance minus paid amount, e.g. 1000 - 400.46 =
                    ' 599.54, with no further rounding.
                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impSaldoInsoluto = xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impSaldoAnt - xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impPagado

                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impSaldoInsolutoSpecified = True
                    ' _arrSaldos is indexed by row, i + ii, like the columns above: each related
                    ' document of "FACTURASaPAGO", or each Pago's own document. The Decimal is
                    ' stored as text in the current culture's format.
                    _arrSaldos(i + ii) = xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impSaldoAnt - xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).impPagado

                    ' Documents are numbered from 1 within their Pago.
                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).ordenador = (ii + 1)
                    xml.Complementos.Pagos.Pago(i).DoctoRelacionado(ii).ordenadorPago = (i + 1)

                Next

            Next


            ' Reached only when every row passed its checks; each early Return False leaves
            ' blnRespuesta unset and _arrSaldos only partly filled.
            blnRespuesta = True
        Catch ex As Exception
            ' Any exception in the Try, such as a missing column, a bad number or an empty table,
            ' is turned into a False result carrying its message.
            _strError = ex.Message
            blnRespuesta = False
        End Try

        ' The caller should read _strError only when this is False, and ArrSaldos only when it is
        ' True.
        Return blnRespuesta
    End Function
End Class
