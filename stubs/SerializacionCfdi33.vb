' Stand-in for the CFDI 3.3 serialization library SerializacionCfdi33 (not served by any registry):
' the receipt classes GeneraCFDI fills and a short part of the SAT catalogs. XmlSerializer writes a
' Comprobante in a plain intermediate form, described by ComprobantePagos.xsd beside this file.
Imports System.Xml.Serialization

Namespace SerializacionCfdi33.Comprobante33
    Public Class Comprobante
        <XmlAttribute> Public version, serie, folio, lugarExpedicion As String
        <XmlAttribute> Public fecha As Date
        <XmlAttribute> Public tipoDeComprobante As Catalogos.TipoComprobante.c_TipoDeComprobante
        Public CfdiRelacionados As ComprobanteCfdiRelacionados
        Public Emisor As ComprobanteEmisor
        Public Receptor As ComprobanteReceptor
        <XmlArrayItem("Concepto")> Public Conceptos() As ComprobanteConcepto
        Public Totales As ComprobanteTotales
        Public DatosExtraCFD As ComprobanteDatosExtraCFD
        Public Control As ComprobanteControl
        Public Complementos As ComprobanteComplementos
    End Class

    Public Class ComprobanteCfdiRelacionados
        <XmlAttribute> Public tipoRelacion As String
        <XmlElement> Public CfdiRelacionado() As ComprobanteCfdiRelacionadosCfdiRelacionado
    End Class

    Public Class ComprobanteCfdiRelacionadosCfdiRelacionado
        <XmlAttribute> Public uuid As String
        <XmlAttribute> Public ordenador As Integer
        <XmlIgnore> Public ordenadorSpecified As Boolean
    End Class

    Public Class ComprobanteEmisor
        <XmlAttribute> Public rfc, nombre As String
        <XmlAttribute> Public regimenFiscal As Catalogos.RegimenFiscal.c_RegimenFiscal
    End Class

    Public Class ComprobanteReceptor
        <XmlAttribute> Public rfc, nombre As String
        <XmlAttribute> Public usoCfdi As Catalogos.UsoCFDI.c_UsoCFDI
    End Class

    Public Class ComprobanteConcepto
        <XmlAttribute> Public claveProdServ, descripcion As String
        <XmlAttribute> Public cantidad, valorUnitario, importe As Decimal
        <XmlAttribute> Public claveUnidad As Catalogos.ClaveUnidad.c_ClaveUnidad
        <XmlAttribute> Public ordenador, nivel, padre As Integer
    End Class

    Public Class ComprobanteTotales
        <XmlAttribute> Public subTotal, total As Decimal
        <XmlAttribute> Public moneda As Catalogos.Moneda.c_Moneda
    End Class

    Public Class ComprobanteDatosExtraCFD
        <XmlAttribute> Public extra1, extra2, extra3, extra4, extra5, extra6, extra7, extra8, extra9, extra10,
            extra11, extra12, extra13, extra14, extra15, extra16, extra17, extra18, extra19, extra20,
            extra21, extra22, extra23, extra24, extra25, extra26, extra27, extra28, extra29, extra30,
            extra31, extra32, extra33, extra34, extra35, extra36, extra37, extra38, extra39, extra40,
            extra41, extra42, extra43, extra44, extra45, extra46, extra47, extra48, extra49, extra50 As String
    End Class

    Public Class ComprobanteControl
        <XmlAttribute> Public addendaId, cfdId, complementoId, estatusId, estatusIdArchivo, estatusIdCorreo, estatusIdImpresion, rechazoId As Integer
        <XmlIgnore> Public addendaIdSpecified As Boolean
        <XmlAttribute> Public formatoCorreo, formatoImpresion, formatoWeb, correo As String
    End Class

    Public Class ComprobanteComplementos
        Public Pagos As ComprobanteComplementosPagos
    End Class

    Public Class ComprobanteComplementosPagos
        <XmlAttribute> Public version As String
        <XmlElement> Public Pago() As ComprobanteComplementosPagosPago
    End Class

    Public Class ComprobanteComplementosPagosPago
        <XmlAttribute> Public fechaPago As Date
        <XmlAttribute> Public formaDePagoP As Catalogos.FormaPago.c_FormaPago
        <XmlAttribute> Public monedaP As Catalogos.Moneda.c_Moneda
        <XmlAttribute> Public tipoCambioP, monto As Decimal
        <XmlIgnore> Public tipoCambioPSpecified As Boolean
        <XmlAttribute> Public numOperacion, rfcEmisorCtaOrd, nomBancoOrdExt, ctaOrdenante, rfcEmisorCtaBen, ctaBeneficiario As String
        <XmlAttribute> Public ordenadorPago As Integer
        <XmlElement> Public DoctoRelacionado() As ComprobanteComplementosPagosPagoDoctoRelacionado
    End Class

    Public Class ComprobanteComplementosPagosPagoDoctoRelacionado
        <XmlAttribute> Public idDocumento, serie, folio, numParcialidad As String
        <XmlAttribute> Public monedaDR As Catalogos.Moneda.c_Moneda
        <XmlAttribute> Public metodoDePagoDR As Catalogos.MetodoPago.c_MetodoPago
        <XmlAttribute> Public tipoCambioDR, impSaldoAnt, impPagado, impSaldoInsoluto As Decimal
        <XmlIgnore> Public tipoCambioDRSpecified, impSaldoAntSpecified, impPagadoSpecified, impSaldoInsolutoSpecified As Boolean
        <XmlAttribute> Public ordenador, ordenadorPago As Integer
    End Class
End Namespace

' SAT catalogs, shortened to the codes a payment receipt needs. A member carries its SAT code as its
' XML name (XmlEnum), or is named by the code itself.
Namespace SerializacionCfdi33.Comprobante33.Catalogos.TipoComprobante
    Public Enum c_TipoDeComprobante
        I
        E
        T
        N
        P
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.FormaPago
    Public Enum c_FormaPago
        <XmlEnum("01")> Efectivo
        <XmlEnum("02")> Cheque
        <XmlEnum("03")> TransferenciaElectrónicaDeFondos
        <XmlEnum("04")> TarjetaCrédito
        <XmlEnum("05")> MonederoElectrónico
        <XmlEnum("06")> DineroElectrónico
        <XmlEnum("08")> ValesDeDespensa
        <XmlEnum("12")> DaciónEnPago
        <XmlEnum("13")> PagoPorSubrogación
        <XmlEnum("14")> PagoPorConsignación
        <XmlEnum("15")> Condonación
        <XmlEnum("17")> Compensación
        <XmlEnum("23")> Novación
        <XmlEnum("24")> Confusión
        <XmlEnum("25")> RemisiónDeDeuda
        <XmlEnum("26")> PrescripciónOCaducidad
        <XmlEnum("27")> ASatisfacciónDelAcreedor
        <XmlEnum("28")> TarjetaDébito
        <XmlEnum("29")> TarjetaServicios
        <XmlEnum("30")> AplicaciónDeAnticipos
        <XmlEnum("31")> IntermediarioPagos
        <XmlEnum("99")> PorDefinir
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.MetodoPago
    Public Enum c_MetodoPago
        PUE
        PPD
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.TipoRelacion
    Public Enum c_TipoRelacion
        <XmlEnum("01")> NotaDeCrédito
        <XmlEnum("02")> NotaDeDébito
        <XmlEnum("03")> DevoluciónDeMercancía
        <XmlEnum("04")> Sustitución
        <XmlEnum("05")> TrasladosPrevios
        <XmlEnum("06")> FacturaDeTraslados
        <XmlEnum("07")> AplicaciónDeAnticipo
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.RegimenFiscal
    Public Enum c_RegimenFiscal
        <XmlEnum("601")> GeneralDeLeyPersonasMorales
        <XmlEnum("603")> PersonasMoralesConFinesNoLucrativos
        <XmlEnum("605")> SueldosYSalarios
        <XmlEnum("606")> Arrendamiento
        <XmlEnum("608")> DemásIngresos
        <XmlEnum("610")> ResidentesEnElExtranjero
        <XmlEnum("611")> IngresosPorDividendos
        <XmlEnum("612")> ActividadesEmpresarialesYProfesionales
        <XmlEnum("614")> IngresosPorIntereses
        <XmlEnum("616")> SinObligacionesFiscales
        <XmlEnum("620")> SociedadesCooperativasDeProducción
        <XmlEnum("621")> IncorporaciónFiscal
        <XmlEnum("622")> ActividadesAgrícolasGanaderasSilvícolasYPesqueras
        <XmlEnum("623")> OpcionalParaGruposDeSociedades
        <XmlEnum("624")> Coordinados
        <XmlEnum("625")> PlataformasTecnológicas
        <XmlEnum("626")> SimplificadoDeConfianza
        <XmlEnum("628")> Hidrocarburos
        <XmlEnum("629")> RegímenesFiscalesPreferentes
        <XmlEnum("630")> EnajenaciónDeAcciones
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.Pais
    Public Enum c_Pais
        MEX
        USA
        CAN
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.UsoCFDI
    Public Enum c_UsoCFDI
        G01
        G02
        G03
        I01
        I04
        I08
        D01
        P01
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.ClaveUnidad
    Public Enum c_ClaveUnidad
        ACT
        H87
        E48
        KGM
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.Moneda
    Public Enum c_Moneda
        MXN
        USD
        EUR
        CAD
        GBP
        JPY
        CHF
        XXX
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.Impuesto
    Public Enum c_Impuesto
        <XmlEnum("001")> ISR
        <XmlEnum("002")> IVA
        <XmlEnum("003")> IEPS
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.TasaOCuota
    Public Enum c_TasaOCuota
        <XmlEnum("0.000000")> Tasa0
        <XmlEnum("0.080000")> Tasa8
        <XmlEnum("0.160000")> Tasa16
    End Enum
End Namespace

Namespace SerializacionCfdi33.Comprobante33.Catalogos.TipoFactor
    Public Enum c_TipoFactor
        Tasa
        Cuota
        Exento
    End Enum
End Namespace
