' Static and instance helpers for CFDI invoice XML and for a permissions screen. Two
' re-serializers, limpiarXml and removeNameSpace, walk the input with XmlTextReader and rebuild
' the markup, escaping each attribute value they copy and each text node through limpiarAtributo;
' getValuesXML runs limpiarXml before parsing and reading key values. Other methods load the text
' into an XmlDocument, with XmlResolver set to Nothing, to blank or remove Addenda and Complemento
' sections, or work on the raw string to cut out an addenda or extract a complement with its
' namespace. DesgloceImpuestos turns the tax nodes into "<br>"-separated attributes, and the two
' JSON builders serialize a permissions DataTable, reporting failures through the per-thread
' ErrorNumero and ErrorDescripcion. Smaller helpers clean strings, drop zero-only DataTable
' columns, download a certificate, delete a folder's files and look up currency decimals.
Imports System.IO
Imports System.Xml
Imports System.Web.HttpContext
Imports System.Text
Imports CFDI

Imports Jayrock.Json
Imports cfdiWebFenbevia.Certificados
Imports System.Configuration
Imports System.Text.RegularExpressions


''' <summary>
''' Shared helpers sit beside instance methods (descargar, BorraArchivos, LimpiaDataTable,
''' getDecimales, limpiarCadena, DesgloceImpuestos), and those need a Funciones instance to be
''' called.
''' </summary>
Public Class Funciones
    ''' <summary>
    ''' These back ErrorNumero and ErrorDescripcion with one value per thread, so each request reads
    ''' its own. The JSON builders set them on failure.
    ''' </summary>
    <ThreadStatic> Private Shared strErrorNum As String = String.Empty
    <ThreadStatic> Private Shared strErrorDesc As String = String.Empty


    ''' <summary>
    ''' Holds the code set by the last failing JSON builder on this thread, such as "/001/EXCEP001".
    ''' Because the backing fields are ThreadStatic, their String.Empty initializers run only on the
    ''' thread that first initializes the class; on other threads they read Nothing until a builder
    ''' sets them. Nothing here resets them after a success, so read them only after a False return.
    ''' </summary>
    Public Shared Property ErrorNumero As String
        Get
            Return strErrorNum
        End Get
        Set(value As String)
            strErrorNum = value
        End Set
    End Property

    Public Shared Property ErrorDescripcion As String
        Get
            Return strErrorDesc
        End Get
        Set(value As String)
            strErrorDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the password has at least eight characters and no whitespace, and
    ''' contains at least one digit, one lowercase letter, one uppercase letter and one of
    ''' @#$%^&amp;+=. Each lookahead checks one rule from the start of the string, so "Abcdef1@"
    ''' passes while "abcdef1@" fails for lack of an uppercase letter. The letter classes are ASCII
    ''' ranges, so "Ñ" counts as neither case. A Nothing password makes IsMatch throw.
    ''' </summary>
    Public Shared Function validarPass(ByVal password As String) As Boolean
        Dim re = New Regex("^(?=.*[0-9])(?=.*[a-z])(?=.*[A-Z])(?=.*[@#$%^&+=])(?=[^\s]+$).{8,}$")
        Return re.IsMatch(password)
    End Function

    ''' <summary>
    ''' Re-serializes an XML string so that every attribute value and text node is escaped again by
    ''' limpiarAtributo. Empty input returns an empty string without parsing; a Nothing argument
    ''' throws on the Equals call, and malformed markup throws from the reader.
    ''' </summary>
    Public Shared Function limpiarXml(ByVal xml As String) As String
        If Not xml.Equals(String.Empty) Then
            ' Exactly one leading character is dropped when the text does not start with "<", such
            ' as a byte-order mark left in the string; with two stray characters the second one
            ' stays.
            If Not xml.StartsWith("<") Then
                xml = xml.Remove(0, 1)
            End If
            ' Only elements, attributes, end tags and text are copied. The XML declaration,
            ' comments, CDATA sections, processing instructions and whitespace between tags are
            ' dropped. Values arrive with entities decoded and are escaped again by
            ' limpiarAtributo, so "&amp;" stays "&amp;" while "Ñ" becomes "&#209;".
            Dim xmlReader As XmlTextReader = New XmlTextReader(New StringReader(xml))
            ' With no resolver, the reader fetches no external DTD or entity while parsing.
            xmlReader.XmlResolver = Nothing
            Dim metaXml As StringBuilder = New StringBuilder()
            Dim salto As Boolean
            While xmlReader.Read()
                Select Case xmlReader.NodeType
                    Case XmlNodeType.Element
                        ' salto records IsEmptyElement before the attributes are visited, because
                        ' MoveToNextAttribute moves the reader onto attribute nodes, where
                        ' IsEmptyElement is False. "<a/>" is written back as "<a/>", while
                        ' "<a></a>" yields an Element and then an EndElement and comes out as
                        ' "<a></a>".
                        salto = False
                        If xmlReader.IsEmptyElement Then
                            salto = True : Else : salto = False
                        End If
                        metaXml.Append("<" & xmlReader.Name)
                        If xmlReader.HasAttributes Then
                            ' The reader reports namespace declarations as attributes too, so
                            ' xmlns and xmlns:prefix pairs are copied with the rest, in document
                            ' order.
                            While xmlReader.MoveToNextAttribute()
                                metaXml.Append(" " & xmlReader.Name & "=""" & limpiarAtributo(xmlReader.Value) & """")
                            End While
                        End If
                        If salto = True Then
                            metaXml.Append("/>")
                        Else
                            metaXml.Append(">")
                        End If
                    Case XmlNodeType.Text
                        ' Text is trimmed before escaping, so "<a>  x  </a>" becomes "<a>x</a>".
                        metaXml.Append(limpiarAtributo(xmlReader.Value.Trim()))
                    Case XmlNodeType.EndElement
                        metaXml.Append("</" & xmlReader.Name & ">")
                End Select
            End While
            Return metaXml.ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Trims the spaces around each "|"-separated field and joins the fields again with "|", so " a
    ''' | b |c " becomes "a|b|c". A field that begins or ends with character 160 is appended
    ''' untouched, so its leading and trailing characters survive. An empty string gives one empty
    ''' field and comes back empty; Nothing throws on Split.
    ''' </summary>
    Public Shared Function limpiarCo(ByVal cadena As String) As String
        Dim consulta As String = String.Empty
        Dim cadenaFormada As StringBuilder = New StringBuilder()

        For i As Integer = 0 To cadena.Split("|").Length - 1
            If cadena.Split("|")(i).StartsWith(Chr(160)) Or cadena.Split("|")(i).EndsWith(Chr(160)) Then
                cadenaFormada.Append(cadena.Split("|")(i))
            Else
                cadenaFormada.Append(cadena.Split("|")(i).Trim())
            End If
            ' The separator goes after every field but the last, so the field count matches the
            ' input, including empty fields: "a||b" stays "a||b".
            If i <> cadena.Split("|").Length - 1 Then
                cadenaFormada.Append("|")
            End If
        Next
        Return cadenaFormada.ToString()
    End Function

    ''' <summary>
    ''' Returns a new document parsed from oldDom's text after a case-insensitive regex deletes each
    ''' name="value" run that starts with xmlns or xsi, such as xmlns:cfdi="..." or
    ''' xsi:schemaLocation="...". The space before each removed run remains, and oldDom itself is
    ''' left unchanged. The pattern works on raw text and requires double quotes, so a single-quoted
    ''' value does not match.
    ''' </summary>
    Public Shared Function stripDocumentNamespace(ByVal oldDom As XmlDocument) As XmlDocument
        Dim newDom As New XmlDocument
        newDom.XmlResolver = Nothing
        newDom.LoadXml(System.Text.RegularExpressions.Regex.Replace(oldDom.OuterXml, "((xmlns|xsi):?[^=]*=[""][^""]*[""])", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline))
        Return newDom
    End Function

    ''' <summary>
    ''' Escapes a value for use inside a double-quoted XML attribute or as text, and folds control
    ''' characters. NUL is removed, and tab, line feed and carriage return each become one space, so
    ''' "a", CR, LF, "b" becomes "a  b" with two spaces. The value must arrive unescaped, because
    ''' every "&amp;" is rewritten: an "&amp;amp;" in the input comes out as "&amp;amp;amp;".
    ''' </summary>
    Public Shared Function limpiarAtributo(ByVal cadena As String) As String
        cadena = Replace(cadena, Chr(0), "", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, Chr(9), " ", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, Chr(10), " ", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, Chr(13), " ", 1, , CompareMethod.Binary)
        ' "&" must be escaped before any rule that emits an entity. Moved lower, the "&lt;"
        ' produced below would turn into "&amp;lt;". Example: "A<B & C" becomes "A&lt;B &amp; C".
        cadena = Replace(cadena, "&", "&amp;", 1, , CompareMethod.Binary)
        ' Quote, apostrophe, less-than and greater-than become named entities, which keeps the
        ' result valid whether it ends up in an attribute or in element text.
        cadena = Replace(cadena, Chr(34), "&quot;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, Chr(39), "&apos;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, Chr(60), "&lt;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, Chr(62), "&gt;", 1, , CompareMethod.Binary)
        ' From here on, each listed character becomes a decimal character reference, so these
        ' characters appear in the result as plain ASCII. CompareMethod.Binary makes each match
        ' case-sensitive, so "Ñ" becomes "&#209;" while "ñ" becomes "&#241;". Characters with no
        ' rule here pass through unchanged.
        cadena = Replace(cadena, Chr(160), "&#160;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¢", "&#162;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "£", "&#163;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¤", "&#164;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¥", "&#165;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¦", "&#166;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "§", "&#167;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¨", "&#168;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "©", "&#169;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ª", "&#170;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "«", "&#171;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¬", "&#172;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "®", "&#174;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¯", "&#175;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "°", "&#176;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "±", "&#177;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "²", "&#178;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "³", "&#179;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "´", "&#180;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "µ", "&#181;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¶", "&#182;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "·", "&#183;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¹", "&#185;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "º", "&#186;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "»", "&#187;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¼", "&#188;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "½", "&#189;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "¾", "&#190;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "À", "&#192;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Á", "&#193;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Â", "&#194;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ã", "&#195;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ä", "&#196;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Å", "&#197;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Æ", "&#198;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ç", "&#199;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "È", "&#200;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "É", "&#201;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ê", "&#202;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ë", "&#203;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ì", "&#204;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Í", "&#205;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Î", "&#206;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ï", "&#207;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ð", "&#208;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ñ", "&#209;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ò", "&#210;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ó", "&#211;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ô", "&#212;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Õ", "&#213;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ö", "&#214;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "×", "&#215;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ø", "&#216;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ù", "&#217;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ú", "&#218;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Û", "&#219;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ü", "&#220;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Ý", "&#221;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "Þ", "&#222;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ß", "&#223;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "à", "&#224;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "á", "&#225;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "â", "&#226;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ã", "&#227;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ä", "&#228;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "å", "&#229;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "æ", "&#230;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ç", "&#231;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "è", "&#232;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "é", "&#233;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ê", "&#234;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ë", "&#235;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ì", "&#236;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "í", "&#237;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "î", "&#238;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ï", "&#239;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ð", "&#240;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ñ", "&#241;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ò", "&#242;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ó", "&#243;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ô", "&#244;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "õ", "&#245;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ö", "&#246;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "÷", "&#247;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ø", "&#248;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ù", "&#249;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ú", "&#250;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "û", "&#251;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ü", "&#252;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ý", "&#253;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "þ", "&#254;", 1, , CompareMethod.Binary)
        cadena = Replace(cadena, "ÿ", "&#255;", 1, , CompareMethod.Binary)
        'Cambia el caracter ™
        cadena = Replace(cadena, "™", "&#8482;", 1, , CompareMethod.Binary)
        'Cambia el caracter – (Dash)
        cadena = Replace(cadena, "–", "&#8211;", 1, , CompareMethod.Binary)
        'Cambia el caracter “
        cadena = Replace(cadena, Chr(147), "&#8220;", 1, , CompareMethod.Binary)
        'Cambia el caracter   ”
        cadena = Replace(cadena, Chr(148), "&#8221;", 1, , CompareMethod.Binary)
        Return cadena
    End Function

    ''' <summary>
    ''' Rebuilds a CFDI document with a fixed UTF-8 declaration, replacing its namespace
    ''' declarations with ones chosen by the flags. The input's own xmlns and xsi attributes are
    ''' dropped. The element whose local name is comprobante receives the declarations for each True
    ''' flag, in the fixed order below: cfd/3 with prefix cfdi when _boolCfdi is True, otherwise the
    ''' cfd/2 default namespace. Element names keep whatever prefixes they had in the input.
    ''' </summary>
    Public Shared Function removeNameSpace(ByVal xmlDoc As String, ByVal _boolCfdi As Boolean, ByVal _boolAddenda As Boolean, ByVal _boolComplemento As Boolean, ByVal _boolEcb As Boolean, ByVal _boolPsgcfdsp As Boolean, ByVal _boolPsgecfd As Boolean, ByVal _boolTfd As Boolean, ByVal _boolAcIeps As Boolean, ByVal _boolTerceros As Boolean, ByVal _boolVehiculos As Boolean, ByVal _boolIedu As Boolean, ByVal _boolEcc11 As Boolean, ByVal _boolEcc As Boolean, ByVal _boolDonat As Boolean, ByVal _boolDivisas As Boolean, ByVal _boolImplocal As Boolean, ByVal _boolLeyendas As Boolean, ByVal _boolPfic As Boolean, ByVal _boolTuristaPE As Boolean, ByVal _boolSpei As Boolean, ByVal _boolDetallista As Boolean, ByVal _boolRegFiscal As Boolean, ByVal _boolNomina As Boolean, ByVal _boolPagoEspecie As Boolean, ByVal _boolValesDespensa As Boolean, ByVal _boolConsumoCombustibles As Boolean, ByVal _boolAerolineas As Boolean, ByVal _boolNotarios As Boolean, ByVal _boolVehiculoUsado As Boolean, ByVal _boolServicioParcial As Boolean, ByVal _boolRenovYSustVehicular As Boolean, ByVal _boolDestruccion As Boolean, ByVal _boolObrasArte As Boolean, ByVal _boolINE As Boolean, ByVal _boolINE11 As Boolean, ByVal _boolComercioExterior As Boolean) As String
        Dim xmlReader As XmlTextReader
        Dim metaXml As StringBuilder
        Dim salto As Boolean
        Dim version As String
        xmlReader = New XmlTextReader(New StringReader(xmlDoc))
        xmlReader.XmlResolver = Nothing
        metaXml = New StringBuilder()

        ' The input's own declaration is an XmlDeclaration node, which the Select below does not
        ' copy, so the output always starts with this UTF-8 declaration whatever the input
        ' declared.
        version = "<?xml version=""1.0"" encoding=""UTF-8""?>"
        Dim cfdi As String = "xmlns=""http://www.sat.gob.mx/cfd/2"""
        Dim cfdi33 As String = "xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"""
        Dim iedu As String = "xmlns:iedu=""http://www.sat.gob.mx/iedu"""
        Dim ventaVehiculos As String = "xmlns:ventavehiculos=""http://www.sat.gob.mx/ventavehiculos"""
        Dim terceros As String = "xmlns:terceros=""http://www.sat.gob.mx/terceros"""
        Dim tfd As String = "xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"""
        Dim ecc As String = "xmlns:ecc=""http://www.sat.gob.mx/ecc"""
        Dim ecc11 As String = "xmlns:ecc11=""http://www.sat.gob.mx/EstadoDeCuentaCombustible"""
        Dim donat As String = "xmlns:donat=""http://www.sat.gob.mx/donat"""
        Dim divisas As String = "xmlns:divisas=""http://www.sat.gob.mx/divisas"""
        Dim implocal As String = "xmlns:implocal=""http://www.sat.gob.mx/implocal"""
        Dim leyendasFisc As String = "xmlns:leyendasFisc=""http://www.sat.gob.mx/leyendasFiscales"""
        Dim pfic As String = " xmlns:pfic=""http://www.sat.gob.mx/pfic"""
        Dim tpe As String = "xmlns:tpe=""http://www.sat.gob.mx/TuristaPasajeroExtranjero"""
        Dim spei As String = "xmlns:spei=""http://www.sat.gob.mx/spei"""
        Dim detallista As String = "xmlns:detallista=""http://www.sat.gob.mx/detallista"""
        Dim registroFiscal As String = "xmlns:registrofiscal=""http://www.sat.gob.mx/registrofiscal"""
        Dim nomina As String = "xmlns:nomina=""http://www.sat.gob.mx/nomina"""
        Dim pagoEnEspecie As String = "xmlns:pagoenespecie=""http://www.sat.gob.mx/pagoenespecie"""
        Dim valesDespensa As String = "xmlns:valesdedespensa=""http://www.sat.gob.mx/valesdedespensa"""
        Dim consumoCombustibles As String = "xmlns:consumodecombustibles=""http://www.sat.gob.mx/consumodecombustibles"""
        Dim aerolineas As String = "xmlns:aerolineas=""http://www.sat.gob.mx/aerolineas"""
        Dim notariosPub As String = "xmlns:notariospublicos=""http://www.sat.gob.mx/notariospublicos"""
        Dim vehiculoUsado As String = "xmlns:vehiculousado=""http://www.sat.gob.mx/vehiculousado"""
        Dim servicioParcial As String = "xmlns:servicioparcial=""http://www.sat.gob.mx/servicioparcialconstruccion"""
        Dim renovacionYSustitucion As String = "xmlns:decreto=""http://www.sat.gob.mx/renovacionysustitucionvehiculos"""
        Dim certificadoDestruccion As String = "xmlns:destruccion=""http://www.sat.gob.mx/certificadodestruccion"""
        Dim obrasArte As String = "xmlns:obrasarte=""http://www.sat.gob.mx/arteantiguedades"""
        Dim ine As String = "xmlns:ine=""http://www.sat.gob.mx/ine"""
        Dim ine11 As String = "xmlns:ine=""http://www.sat.gob.mx/ine"""
        Dim comercioExterior As String = " xmlns:cce= ""http://www.sat.gob.mx/ComercioExterior"""
        Dim ecb As String = "xmlns:ecb=""http://www.sat.gob.mx/ecb"""
        Dim psgcfdsp As String = "xmlns:psgcfdsp=""http://www.sat.gob.mx/psgcfdsp"""
        Dim psgecfd As String = "xmlns:psgecfd=""http://www.sat.gob.mx/psgecfd"""
        Dim acieps As String = "xmlns:aieps=""http://www.sat.gob.mx/acreditamiento"""
        Dim nameSpaceSchemaLocation As String = "xmlns:NS1=""http://www.w3.org/2001/XMLSchema-instance"""

        metaXml.Append(version)
        While xmlReader.Read()

            Select Case xmlReader.NodeType
                Case XmlNodeType.Element
                    ' Debug.WriteLine calls are compiled only when the DEBUG symbol is defined, so
                    ' release builds skip this tracing.
                    System.Diagnostics.Debug.WriteLine(xmlReader.Name)
                    salto = False
                    ' As in limpiarXml, the empty-element flag is read before MoveToNextAttribute
                    ' moves the reader off the element node.
                    If xmlReader.IsEmptyElement Then
                        salto = True : Else : salto = False
                    End If
                    metaXml.Append("<" & xmlReader.Name)
                    ' LocalName ignores the prefix and ToLower ignores case, so Comprobante,
                    ' cfdi:Comprobante and COMPROBANTE all receive the declarations; a document
                    ' with several such elements gets them on each one.
                    If String.Equals(xmlReader.LocalName.ToLower(), "comprobante") Then
                        If _boolCfdi = True Then
                            metaXml.Append(" " & cfdi33)
                        Else
                            metaXml.Append(" " & cfdi)
                        End If
                        If _boolIedu = True Then
                            metaXml.Append(" " & iedu)
                        End If
                        If _boolVehiculos = True Then
                            metaXml.Append(" " & ventaVehiculos)
                        End If

                        If _boolTerceros = True Then
                            metaXml.Append(" " & terceros)
                        End If
                        If _boolTfd = True Then
                            metaXml.Append(" " & tfd)
                        End If
                        If _boolEcc = True Then
                            metaXml.Append(" " & ecc)
                        End If
                        If _boolEcc11 = True Then
                            metaXml.Append(" " & ecc11)
                        End If
                        If _boolDonat = True Then
                            metaXml.Append(" " & donat)
                        End If
                        If _boolDivisas = True Then
                            metaXml.Append(" " & divisas)
                        End If
                        If _boolImplocal = True Then
                            metaXml.Append(" " & implocal)
                        End If
                        If _boolLeyendas = True Then
                            metaXml.Append(" " & leyendasFisc)
                        End If
                        If _boolPfic = True Then
                            metaXml.Append(" " & pfic)
                        End If
                        If _boolTuristaPE = True Then
                            metaXml.Append(" " & tpe)
                        End If
                        If _boolSpei = True Then
                            metaXml.Append(" " & spei)
                        End If
                        If _boolDetallista = True Then
                            metaXml.Append(" " & detallista)
                        End If
                        If _boolRegFiscal = True Then
                            metaXml.Append(" " & registroFiscal)
                        End If
                        If _boolNomina = True Then
                            metaXml.Append(" " & nomina)
                        End If
                        If _boolPagoEspecie = True Then
                            metaXml.Append(" " & pagoEnEspecie)
                        End If
                        If _boolValesDespensa = True Then
                            metaXml.Append(" " & valesDespensa)
                        End If
                        If _boolConsumoCombustibles = True Then
                            metaXml.Append(" " & consumoCombustibles)
                        End If
                        If _boolAerolineas = True Then
                            metaXml.Append(" " & aerolineas)
                        End If
                        If _boolNotarios = True Then
                            metaXml.Append(" " & notariosPub)
                        End If
                        If _boolVehiculoUsado = True Then
                            metaXml.Append(" " & vehiculoUsado)
                        End If
                        If _boolServicioParcial = True Then
                            metaXml.Append(" " & servicioParcial)
                        End If
                        If _boolRenovYSustVehicular = True Then
                            metaXml.Append(" " & renovacionYSustitucion)
                        End If
                        If _boolDestruccion = True Then
                            metaXml.Append(" " & certificadoDestruccion)
                        End If
                        If _boolObrasArte = True Then
                            metaXml.Append(" " & obrasArte)
                        End If
                        If _boolINE = True Then
                            metaXml.Append(" " & ine)
                        End If
                        If _boolINE11 = True Then
                            metaXml.Append(" " & ine11)
                        End If
                        If _boolComercioExterior = True Then
                            metaXml.Append(" " & comercioExterior)
                        End If
                        If _boolEcb = True Then
                            metaXml.Append(" " & ecb)
                        End If
                        If _boolPsgcfdsp = True Then
                            metaXml.Append(" " & psgcfdsp)
                        End If
                        If _boolPsgecfd = True Then
                            metaXml.Append(" " & psgecfd)
                        End If
                        If _boolAcIeps = True Then
                            metaXml.Append(" " & acieps)
                        End If
                    End If
                    ' Appended on every element, whatever its name, so nested elements repeat it.
                    ' Example with _boolCfdi True and the other flags False: <cfdi:Comprobante
                    ' xmlns:cfdi="old" version="3.2"><cfdi:Emisor rfc="X"/></cfdi:Comprobante>
                    ' becomes the declaration, then <cfdi:Comprobante xmlns:cfdi=(cfd/3)
                    ' xmlns:NS1=(schema instance) version="3.2"><cfdi:Emisor xmlns:NS1=(schema
                    ' instance) rfc="X"/></cfdi:Comprobante>.
                    metaXml.Append(" " & nameSpaceSchemaLocation)
                    If xmlReader.HasAttributes Then
                        While xmlReader.MoveToNextAttribute()
                            System.Diagnostics.Debug.WriteLine(xmlReader.Name & "|" & xmlReader.Value)
                            ' IndexOf is case-sensitive and matches anywhere in the name, so
                            ' xmlns, xmlns:tfd and xsi:schemaLocation are dropped, while an
                            ' attribute spelled XMLNS would be kept. The kept values are escaped
                            ' by limpiarAtributo.
                            If xmlReader.Name.IndexOf("xmlns") = -1 And xmlReader.Name.IndexOf("xsi") = -1 Then
                                metaXml.Append(" " & xmlReader.Name & "=""" & limpiarAtributo(xmlReader.Value) & """")
                            End If
                        End While
                    End If
                    If salto = True Then
                        metaXml.Append("/>")
                    Else
                        metaXml.Append(">")
                    End If
                ' Text content is escaped again through limpiarAtributo, as attribute values are.
                ' As in limpiarXml, comments, CDATA and whitespace nodes are dropped.
                Case XmlNodeType.Text
                    ' Unlike in limpiarXml, the text is not trimmed here, so spaces around element
                    ' content survive.
                    metaXml.Append(limpiarAtributo(xmlReader.Value))
                Case XmlNodeType.EndElement
                    metaXml.Append("</" & xmlReader.Name & ">")
            End Select
        End While
        System.Diagnostics.Debug.WriteLine(metaXml.ToString())
        Return metaXml.ToString()
    End Function

    ''' <summary>
    ''' Parses the document and deletes each addenda element, matched by local name in any case,
    ''' that is a direct child of a top-level comprobante element. The result is the document's
    ''' InnerXml, which includes the XML declaration if the input had one. Malformed input makes
    ''' LoadXml throw.
    ''' </summary>
    Public Shared Function removeAddenda(ByVal xmlDoc As String) As String
        Dim xmlDocument As New XmlDocument
        xmlDocument.XmlResolver = Nothing
        xmlDocument.LoadXml(xmlDoc)
        If Not xmlDoc.Equals(CType(Nothing, String)) Then

            ' Only the document's top-level nodes are examined, so the comprobante must be the
            ' root itself for its addenda to be found.
            For Each element As XmlNode In xmlDocument.ChildNodes
                If element.LocalName.ToLower.Equals("comprobante") Then
                    For Each elementChildNode As XmlNode In element.ChildNodes
                        Dim nodeName As String = elementChildNode.LocalName.ToLower
                        Select Case nodeName
                            Case "addenda"
                                elementChildNode.ParentNode.RemoveChild(elementChildNode)
                        End Select
                    Next
                End If
            Next

        End If
        Return xmlDocument.InnerXml
    End Function

    ''' <summary>
    ''' Replaces each Complemento child with a new empty element, discarding its content while
    ''' keeping its place among the siblings. The lowercase version attribute decides the form:
    ''' "2.0" gives an unprefixed Complemento and "3.0" gives a cfdi:Complemento in the cfd/3
    ''' namespace. Any other value, such as "3.2", leaves the original node and its content in
    ''' place.
    ''' </summary>
    Public Shared Function removeComplemento(ByVal xmlDoc As String) As String
        Dim xmlDocument As New XmlDocument
        Dim xmlCreateElement As XmlElement
        Dim elements As XmlNodeList
        Dim nodeComprobante As XmlNode
        Dim versionValue = String.Empty

        xmlDocument.XmlResolver = Nothing
        xmlDocument.Load(New StringReader(xmlDoc))

        If Not xmlDocument Is Nothing Then
            ' GetElementsByTagName with the qualified name of the document's last top-level node
            ' finds every element of that name at any depth, normally just the root. If a comment
            ' follows the root, LastChild is that comment, its name is "#comment", the search
            ' finds nothing and the document comes back unchanged.
            elements = xmlDocument.GetElementsByTagName(xmlDocument.LastChild.Name)
            For Each element As XmlNode In elements
                System.Diagnostics.Debug.WriteLine("» Nodo" & vbTab & vbTab & element.Name)
                ' Only a lowercase "version" attribute is read; an element without one, such as a
                ' root with "Version", leaves versionValue as it was.
                If Not element.Attributes("version") Is Nothing Then
                    versionValue = element.Attributes("version").InnerXml
                End If
                nodeComprobante = element
                Dim nodeChildList As XmlNodeList = nodeComprobante.ChildNodes
                For Each nodeChild As XmlNode In nodeChildList
                    System.Diagnostics.Debug.WriteLine("» Nodo hijo" & vbTab & nodeChild.Name)
                    ' Name is compared exactly, so only "Complemento" or "cfdi:Complemento" match;
                    ' another prefix, such as "c:Complemento", does not.
                    If nodeChild.Name.Equals("Complemento") Or nodeChild.Name.Equals("cfdi:Complemento") Then
                        If versionValue.Equals("2.0") Then
                            xmlCreateElement = xmlDocument.CreateElement("Complemento")
                            ' ReplaceChild puts the new empty element at the old one's position,
                            ' so the order of the siblings is preserved.
                            element.ReplaceChild(CType(xmlCreateElement, XmlNode), nodeChild)
                        End If
                        If versionValue.Equals("3.0") Then
                            xmlCreateElement = xmlDocument.CreateElement("cfdi", "Complemento", "http://www.sat.gob.mx/cfd/3")
                            element.ReplaceChild(CType(xmlCreateElement, XmlNode), nodeChild)
                        End If
                    End If
                Next
            Next
        End If
        System.Diagnostics.Debug.WriteLine("» " & xmlDocument.InnerXml)
        Return (xmlDocument.InnerXml)
    End Function

    ''' <summary>
    ''' Empties each ComplementoConcepto found under Conceptos/Concepto of the root, replacing it
    ''' with a new empty element named ComplementoConcepto that has no prefix and no namespace.
    ''' LocalName comparisons here are case-sensitive, so a lowercase complementoconcepto is left
    ''' alone. The root is found the same way as in removeComplemento.
    ''' </summary>
    Public Shared Function removeComplementoConcepto(ByVal xmlDoc As String) As String
        Dim xmlDocument As New XmlDocument
        Dim xmlCreateElement As XmlElement
        Dim elements As XmlNodeList
        Dim nodeComprobante As XmlNode
        Dim statusTimbre = String.Empty
        xmlDocument.XmlResolver = Nothing
        xmlDocument.Load(New StringReader(xmlDoc))

        If Not xmlDocument Is Nothing Then
            elements = xmlDocument.GetElementsByTagName(xmlDocument.LastChild.Name)
            For Each element As XmlNode In elements
                nodeComprobante = element
                Dim nodeChildList As XmlNodeList = nodeComprobante.ChildNodes
                For Each nodeChild As XmlNode In nodeChildList
                    If nodeChild.LocalName.Equals("Conceptos") Then
                        Dim conceptoNodeList As XmlNodeList = nodeChild.ChildNodes
                        For Each nodeConcepto As XmlNode In conceptoNodeList
                            If nodeConcepto.LocalName.Equals("Concepto") Then
                                If nodeConcepto.HasChildNodes Then
                                    Dim nodeComplemento As XmlNodeList = nodeConcepto.ChildNodes
                                    For Each nodeComplementoConcepto As XmlNode In nodeComplemento
                                        If nodeComplementoConcepto.LocalName.Equals("ComplementoConcepto") Then
                                            xmlCreateElement = xmlDocument.CreateElement("ComplementoConcepto")
                                            nodeConcepto.ReplaceChild(CType(xmlCreateElement, XmlNode), nodeComplementoConcepto)
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End If
        System.Diagnostics.Debug.WriteLine("» " & xmlDocument.InnerXml)
        Return (xmlDocument.InnerXml)
    End Function

    ''' <summary>
    ''' Removes EstadoDeCuentaCombustible elements, matched by local name in any case, that sit
    ''' directly under a Complemento child of the root. An EstadoDeCuentaCombustible with no child
    ''' nodes is kept, because the HasChildNodes test comes first. Assigning InnerXml parses the
    ''' string like LoadXml does, and the edited document is returned as text.
    ''' </summary>
    Public Shared Function removeComplementoEstadoDeCuentaCombustible(ByVal paramXMLDocComprobante As String) As String
        Dim xmlDocumentComprobante As New XmlDocument
        xmlDocumentComprobante.XmlResolver = Nothing
        xmlDocumentComprobante.InnerXml = paramXMLDocComprobante.ToString
        If xmlDocumentComprobante.HasChildNodes Then
            For Each xmlNodeComprobante As XmlNode In xmlDocumentComprobante.DocumentElement.ChildNodes
                If xmlNodeComprobante.LocalName.ToUpper().Equals("COMPLEMENTO") Then
                    If xmlNodeComprobante.HasChildNodes Then
                        For Each xmlNodeComplemento As XmlNode In xmlNodeComprobante.ChildNodes
                            If xmlNodeComplemento.HasChildNodes Then
                                If xmlNodeComplemento.LocalName.ToUpper().Equals("ESTADODECUENTACOMBUSTIBLE") Then
                                    xmlNodeComplemento.ParentNode.RemoveChild(xmlNodeComplemento)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return xmlDocumentComprobante.InnerXml
    End Function

    ''' <summary>
    ''' Cuts one complement out of a document by plain text search and inserts its namespace
    ''' declaration, so the fragment can stand alone. For opcion "psgecfd" the fragment runs from
    ''' &lt;psgecfd:PrestadoresDeServiciosDeCFD to the first "/&gt;" after it; for "detallista" it
    ''' runs from &lt;detallista:detallista to its closing tag. When the tags are not found, the
    ''' result is an empty string.
    ''' </summary>
    Public Shared Function getComplemento(ByVal xmlDoc As String, ByVal opcion As String) As String
        Dim strComplemento As String = String.Empty
        Dim tagIni As String
        Dim tagFin As String
        Dim [nameSpace] As String
        Dim tagIndexIni As Integer
        Dim tagIndexFin As Integer
        Dim posInsert As Integer = 1

        [nameSpace] = String.Empty
        tagIni = String.Empty
        tagFin = String.Empty
        tagIndexIni = 0
        tagIndexFin = 0

        Select Case opcion
            Case "psgecfd"
                tagIni = "<psgecfd:PrestadoresDeServiciosDeCFD"
                tagFin = "/>"
                [nameSpace] = " xmlns:psgecfd=""http://www.sat.gob.mx/psgecfd"" "
                ' posInsert equals the length of tagIni (36 for
                ' "<psgecfd:PrestadoresDeServiciosDeCFD", 22 for "<detallista:detallista"), so the
                ' declaration lands right after the element name: "<detallista:detallista a=..."
                ' becomes "<detallista:detallista xmlns:detallista=... a=...". The declaration
                ' string carries its own leading and trailing space.
                posInsert = 36
            Case "detallista"
                tagIni = "<detallista:detallista"
                tagFin = "</detallista:detallista>"
                [nameSpace] = " xmlns:detallista=""http://www.sat.gob.mx/detallista"" "
                posInsert = 22
        End Select

        ' Both tags must be found past index 0. With an unrecognized opcion, tagIni stays empty,
        ' IndexOf("") returns 0 and the test fails, so an empty string is returned.
        If xmlDoc.IndexOf(tagIni) > 0 And xmlDoc.IndexOf(tagFin) > 0 Then
            tagIndexIni = xmlDoc.IndexOf(tagIni)
            ' The end tag is searched from the start tag onward, and the fragment includes it. For
            ' psgecfd, that is the first "/>" after the start tag.
            tagIndexFin = (xmlDoc.IndexOf(tagFin, tagIndexIni)) + tagFin.Length
            strComplemento = xmlDoc.Substring(tagIndexIni, tagIndexFin - tagIndexIni)
            strComplemento = strComplemento.Insert(posInsert, [nameSpace])
        End If
        Return strComplemento
    End Function

    ''' <summary>
    ''' Collapses runs of spaces to one space by repeating Replace until no pair is left. Each pass
    ''' roughly halves a run, so five spaces become three, then two, then one over three passes.
    ''' Only the space character counts, so tabs and other blanks stay as they are. A Nothing
    ''' argument throws on IndexOf.
    ''' </summary>
    Public Shared Function removerDobleEspacio(ByVal cadena As String) As String
        Dim hayDobleEspacio As Boolean = True

        While hayDobleEspacio
            If cadena.IndexOf("  ") >= 0 Then
                cadena = cadena.Replace("  ", " ")
                hayDobleEspacio = True
            Else
                hayDobleEspacio = False
            End If
        End While
        Return cadena
    End Function

    ''' <summary>
    ''' Downloads one certificate file and returns True, or writes a log file and returns False. The
    ''' remote address is SitioFTP, NombreArchivo_Remoto and cert joined with no separator, followed
    ''' by ".cer", so any path separator must already be in the arguments. ".cer" is also appended
    ''' to the local path.
    ''' </summary>
    Function descargar(ByVal SitioFTP As String, ByVal Usuario As String, _
    ByVal Contraseña As String, ByVal RutaArchivo_Local As String, _
    ByVal NombreArchivo_Remoto As String, ByVal cert As String) As Boolean

        Dim RutaArchivo_Remoto As String

        RutaArchivo_Remoto = SitioFTP & NombreArchivo_Remoto & cert & ".cer"

        RutaArchivo_Local = RutaArchivo_Local + ".cer"

        Try
            ' The arguments after the credentials mean: no progress dialog, a 10000-millisecond
            ' connection timeout, and an existing local file is overwritten.
            My.Computer.Network.DownloadFile(RutaArchivo_Remoto, RutaArchivo_Local, Usuario, Contraseña, False, 10000, True)
            Return True
        Catch ex As Exception
            ' Each failure creates a new log file, named with the current time to the second, in
            ' the PathLogs app-setting folder joined without a separator. The file holds a heading
            ' with the time and a dashed line. An exception raised while creating it is not caught
            ' here and leaves the method.
            Dim logStreamWriter As StreamWriter = New StreamWriter(ConfigurationManager.AppSettings("PathLogs") + "LogDescargaCertificado_" + DateTime.Now.ToString("dd-MM-yyyy_HHmmss") + ".txt")

            logStreamWriter.WriteLine("LOG DE ERRORES: " & DateTime.Now())
            logStreamWriter.WriteLine("------------------------------------------------")
            logStreamWriter.WriteLine()
            logStreamWriter.Close()
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Reads version, total, the issuer and receiver rfc and the stamp UUID into the ByRef
    ''' arguments; each one keeps its passed value when its attribute is missing. The method returns
    ''' version and, having no As clause, is typed Object. Attribute lookups are case-sensitive:
    ''' version, total and rfc are read in lowercase, uuid in lowercase directly under the root, and
    ''' UUID in uppercase under Complemento.
    ''' </summary>
    Public Shared Function getValuesXML(ByRef xmlDoc As String, ByRef version As String, ByRef rfcEmisor As String, ByRef rfcReceptor As String, ByRef total As String, ByRef uuid As String)
        Dim xmlDocument As New XmlDocument
        Dim elements As XmlNodeList
        Dim nodeChildList As XmlNodeList
        Dim nodeComplemento As XmlNodeList

        xmlDocument.XmlResolver = Nothing
        ' limpiarXml first drops the declaration, comments and whitespace and re-escapes values;
        ' parsing decodes them again, so a "&#209;" written by limpiarAtributo reads back as "Ñ".
        xmlDocument.Load(New StringReader(Funciones.limpiarXml(xmlDoc)))

        If Not xmlDocument Is Nothing Then
            ' Trailing comment nodes, whose name is "#comment", are removed so that LastChild is
            ' the root element for the search below.
            While xmlDocument.LastChild.Name.Contains("comment")
                xmlDocument.RemoveChild(xmlDocument.LastChild)
            End While
            elements = xmlDocument.GetElementsByTagName(xmlDocument.LastChild.Name)
            For Each element As XmlNode In elements
                ' version and total are read only from an element whose local name is comprobante,
                ' while the child scan below runs for each element found.
                If String.Equals(element.LocalName.ToLower, "comprobante") Then
                    If Not element.Attributes("version") Is Nothing Then
                        version = element.Attributes("version").Value
                    End If
                    If Not element.Attributes("total") Is Nothing Then
                        total = element.Attributes("total").Value
                    End If
                End If

                nodeChildList = element.ChildNodes
                For Each elementChildNode As XmlNode In nodeChildList
                    Dim nodeName As String = elementChildNode.LocalName.ToLower
                    Select Case nodeName
                        Case "emisor"
                            If Not elementChildNode.Attributes("rfc") Is Nothing Then
                                rfcEmisor = elementChildNode.Attributes("rfc").Value
                            End If
                        Case "receptor"
                            If Not elementChildNode.Attributes("rfc") Is Nothing Then
                                rfcReceptor = elementChildNode.Attributes("rfc").Value
                            End If
                        ' When a timbrefiscaldigital exists both directly under the root and
                        ' inside complemento, the one later in document order sets uuid last and
                        ' wins.
                        Case "timbrefiscaldigital"
                            If Not elementChildNode.Attributes("uuid") Is Nothing Then
                                uuid = elementChildNode.Attributes("uuid").Value
                            End If
                        Case "complemento"
                            nodeComplemento = elementChildNode.ChildNodes
                            For Each elementChildComplemento As XmlNode In nodeComplemento
                                Dim nodeComplemetoName As String = elementChildComplemento.LocalName.ToLower
                                Select Case nodeComplemetoName
                                    Case "timbrefiscaldigital"
                                        If Not elementChildComplemento.Attributes("UUID") Is Nothing Then
                                            uuid = elementChildComplemento.Attributes("UUID").Value
                                        End If
                                End Select
                            Next
                    End Select
                Next
            Next
        End If
        Return version
    End Function

    ''' <summary>
    ''' Cuts the span from the first &lt;cfdi:Addenda to the end of the last &lt;/cfdi:Addenda&gt;
    ''' out of the text without parsing. It returns True with strXmls set, or False if Remove
    ''' throws. Without an addenda, strXmls is the input unchanged.
    ''' </summary>
    Public Shared Function removeAddendaString(ByVal strXmle As String, ByRef strXmls As String) As Boolean

        Try
            If strXmle.IndexOf("<cfdi:Addenda") = -1 Then
                strXmls = strXmle
                Return True
            End If
            ' The cut starts one past the "<" and, since the closing tag is 15 characters, also
            ' ends one past it, so the kept "<" joins the text after the closing tag:
            ' "<a><cfdi:Addenda>x</cfdi:Addenda></a>" becomes "<a></a>". This relies on a tag
            ' following the addenda immediately. Without a closing tag, LastIndexOf gives -1, the
            ' count is negative once the addenda starts past index 14, and Remove throws, so the
            ' method returns False.
            strXmls = strXmle.Remove(strXmle.IndexOf("<cfdi:Addenda") + 1, strXmle.LastIndexOf("</cfdi:Addenda>") + 16 - (strXmle.IndexOf("<cfdi:Addenda") + 1))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the files matched by strPath followed by "*.*", so strPath needs its trailing
    ''' separator, and always returns True. Dir without arguments continues the listing that was
    ''' started with the pattern. A file whose Kill throws is remembered in strArchivo and skipped;
    ''' if the listing later returns that same path, the loop ends there. Only the latest failure is
    ''' remembered.
    ''' </summary>
    Public Function BorraArchivos(ByVal strPath As String) As Boolean
        Dim strTemp As String
        Dim strArchivo As String = String.Empty

        strTemp = Dir(strPath + "*.*")
        Do While strTemp <> ""
            Try
                If String.Equals(strPath & strTemp, strArchivo) Then Exit Do
                Kill(strPath & strTemp)
                strTemp = Dir()
            Catch ex As Exception
                strArchivo = strPath & strTemp
                strTemp = Dir()
            End Try
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Turns each permission row into a JSON object and returns them as one array in
    ''' outStrJsonControlesPermisosExtra, returning True; an empty table gives "[]". Rows whose
    ''' column 1 is "-" are skipped. Columns 0 to 4 are written as strings. Columns 5 to 7 go
    ''' through Convert.ToInt32 and then Convert.ToBoolean, so "0" becomes "false" and any other
    ''' integer becomes "true", still written as JSON strings. A non-integer there throws, which
    ''' sets ErrorNumero and ErrorDescripcion and returns False.
    ''' </summary>
    Public Shared Function bool001crearJsonChecksPermisosExtra_Alta(ByVal DTablePermisosAplicacion As DataTable, ByRef outStrJsonControlesPermisosExtra As String) As Boolean
        'REM {"ordenCtrl":"","tipoCtrl":"","idCtrl":"","nombreCtrl":"","longitudCtrl":"","permitirVacioCtrl":"","deshabilitadoCtrl":"","ocultoCtrl":""}
        outStrJsonControlesPermisosExtra = String.Empty
        Try
            Dim sWriter As New StringWriter
            Using textWriter As New JsonTextWriter(sWriter)
                textWriter.WriteStartArray()
                For Each row As DataRow In DTablePermisosAplicacion.Rows
                    If Not row(1).ToString().Equals("-") Then
                        textWriter.WriteStartObject()
                        textWriter.WriteMember("ordenCtrl")
                        textWriter.WriteString(row(0).ToString)
                        textWriter.WriteMember("tipoCtrl")
                        textWriter.WriteString(row(1).ToString)
                        textWriter.WriteMember("idCtrl")
                        textWriter.WriteString(row(2).ToString)
                        textWriter.WriteMember("nombreCtrl")
                        textWriter.WriteString(row(3).ToString)
                        textWriter.WriteMember("longitudCtrl")
                        textWriter.WriteString(row(4).ToString)
                        textWriter.WriteMember("permitirVacioCtrl")
                        textWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(row(5).ToString)).ToString().ToLower)
                        textWriter.WriteMember("deshabilitadoCtrl")
                        textWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(row(6).ToString)).ToString().ToLower)
                        textWriter.WriteMember("ocultoCtrl")
                        textWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(row(7).ToString)).ToString().ToLower)
                        textWriter.WriteEndObject()
                    End If
                Next
                textWriter.WriteEndArray()
            End Using
            ' The output is assigned only after the array is closed, so a failure midway leaves it
            ' as the empty string set at the start.
            outStrJsonControlesPermisosExtra = sWriter.ToString
            Return True
        Catch ex As Exception
            ErrorNumero = "/001/EXCEP001"
            ' Quotes and line breaks are stripped so the message is a single line without quote
            ' characters. ErrorNumero and ErrorDescripcion are per thread, so a later failure in
            ' the same request overwrites them.
            ErrorDescripcion = ex.Message.Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same array as bool001crearJsonChecksPermisosExtra_Alta, with error code
    ''' "/002/EXCEP001", plus a valueCtrl member taken from column 8. For a row whose type is
    ''' checkbox in any case, the value goes through the same integer-to-boolean conversion, so "1"
    ''' gives "true"; for any other row it is the trimmed text. A table with fewer than nine columns
    ''' throws on row(8), which is reported as a failure.
    ''' </summary>
    Public Shared Function bool002crearJsonChecksPermisosExtra_Editar(ByVal DTablePermisosAplicacion As DataTable, ByRef outStrJsonControlesPermisosExtra As String) As Boolean
        'REM {"ordenCtrl":"","tipoCtrl":"","idCtrl":"","nombreCtrl":"","longitudCtrl":"","permitirVacioCtrl":"","deshabilitadoCtrl":"","ocultoCtrl":"","valueCtrl":""}
        outStrJsonControlesPermisosExtra = String.Empty
        Try
            Dim sWriter As New StringWriter
            Using textWriter As New JsonTextWriter(sWriter)
                textWriter.WriteStartArray()
                For Each row As DataRow In DTablePermisosAplicacion.Rows
                    If Not row(1).ToString().Equals("-") Then
                        textWriter.WriteStartObject()
                        textWriter.WriteMember("ordenCtrl")
                        textWriter.WriteString(row(0).ToString)
                        textWriter.WriteMember("tipoCtrl")
                        textWriter.WriteString(row(1).ToString)
                        textWriter.WriteMember("idCtrl")
                        textWriter.WriteString(row(2).ToString)
                        textWriter.WriteMember("nombreCtrl")
                        textWriter.WriteString(row(3).ToString)
                        textWriter.WriteMember("longitudCtrl")
                        textWriter.WriteString(row(4).ToString)
                        textWriter.WriteMember("permitirVacioCtrl")
                        textWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(row(5).ToString)).ToString().ToLower)
                        textWriter.WriteMember("deshabilitadoCtrl")
                        textWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(row(6).ToString)).ToString().ToLower)
                        textWriter.WriteMember("ocultoCtrl")
                        textWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(row(7).ToString)).ToString().ToLower)
                        If row(1).ToString().ToLower().Equals("checkbox") Then
                            textWriter.WriteMember("valueCtrl")
                            textWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(row(8).ToString)).ToString().ToLower)
                        Else
                            textWriter.WriteMember("valueCtrl")
                            textWriter.WriteString(row(8).ToString.Trim)
                        End If
                        textWriter.WriteEndObject()
                    End If
                Next
                textWriter.WriteEndArray()
            End Using
            outStrJsonControlesPermisosExtra = sWriter.ToString
            Return True
        Catch ex As Exception
            ErrorNumero = "/002/EXCEP001"
            ErrorDescripcion = ex.Message.Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes each column from index 3 onward whose values are all "0" after trimming or empty
    ''' strings, always keeping the first three columns; it returns False if anything throws.
    ''' Example: in columns A to E, if D holds "0", " 0" and "" while E holds "0", "5" and "0", then
    ''' D is removed and E is kept. With no rows, each column from index 3 onward is removed.
    ''' </summary>
    Public Function LimpiaDataTable(ByRef dt As DataTable) As Boolean
        Try
            ' Names are collected before any removal because dt.Columns shifts as columns go. The
            ' array has Count minus 3 slots; with exactly three columns it is empty, and with
            ' fewer the negative bound throws and the method returns False.
            Dim arrayEliminar(dt.Columns.Count - 4) As String
            Dim indiceEliminar = 0

            For i As Integer = 3 To dt.Columns.Count - 1
                arrayEliminar(indiceEliminar) = (dt.Columns(i).ColumnName)
                indiceEliminar += 1
            Next
            Dim soloCeros As Boolean
            'Asumiendo que seran puros ceros, cuando se encuentre diferente se seran columnas con datos
            For indiceColumna As Integer = 0 To arrayEliminar.Length - 1
                soloCeros = True  'Asumiendo que seran puros ceros, cuando se encuentre un valor diferente se movera a falso
                For i As Integer = 0 To dt.Rows.Count - 1
                    ' Or evaluates both operands. A DBNull cell is neither "0" after ToString nor
                    ' equal to String.Empty as an object, so it counts as data and keeps its
                    ' column.
                    If Not (dt.Rows(i)(arrayEliminar(indiceColumna)).ToString().Trim().Equals("0") Or _
                       dt.Rows(i)(arrayEliminar(indiceColumna).Trim()).Equals(String.Empty)) Then
                        soloCeros = False
                        Exit For
                    End If
                Next
                If soloCeros Then 'Si es true se podra eliminar esa columna
                    dt.Columns.Remove(arrayEliminar(indiceColumna).Trim())
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets decMoneda to the decimal count stored for moneda in Monedas.DictCatMonedas, calling
    ''' Monedas.CargaCatMonedas first when the catalog is empty. The key comparison is exact and
    ''' case-sensitive. When no key matches, decMoneda keeps the value passed in, and the method
    ''' returns True either way.
    ''' </summary>
    Public Function getDecimales(ByVal moneda As String, ByRef decMoneda As Integer) As Boolean
        Dim descMon As KeyValuePair(Of String, Integer)
        If (Monedas.DictCatMonedas.Count = 0) Then
            Monedas.CargaCatMonedas()
        End If

        For Each descMon In Monedas.DictCatMonedas
            If descMon.Key.Equals(moneda) Then
                decMoneda = descMon.Value
                Exit For
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Flattens text to one line: line breaks and backslashes become spaces, while apostrophes,
    ''' colons and both parentheses are removed. For example, "Calle 5 (Int: 2)", then a CRLF, then
    ''' "Col" becomes "Calle 5 Int 2 Col".
    ''' </summary>
    Public Function limpiarCadena(ByVal texto As String) As String
        Dim cadenaSalida As String = String.Empty
        cadenaSalida = texto
        ' Line-break pairs are replaced before the single characters, so a CRLF becomes one space
        ' rather than two; the later rules catch a lone CR or LF.
        cadenaSalida = cadenaSalida.Replace(Environment.NewLine, " ")
        cadenaSalida = cadenaSalida.Replace(Chr(13) + Chr(10), " ")
        cadenaSalida = cadenaSalida.Replace(Chr(10), " ")
        cadenaSalida = cadenaSalida.Replace(Chr(13), " ")
        cadenaSalida = cadenaSalida.Replace(Chr(39), "")

        cadenaSalida = cadenaSalida.Replace((Chr(92)), " ") ' Diagonal
        cadenaSalida = cadenaSalida.Replace((Chr(58)), "") 'dos puntos
        cadenaSalida = cadenaSalida.Replace((Chr(40)), "") 'Parentesis que abre
        cadenaSalida = cadenaSalida.Replace((Chr(41)), "") 'Parentesis que cierra
        Return cadenaSalida

    End Function

    ''' <summary>
    ''' Parses a CFDI string and returns the document with its tax lines summarised as
    ''' "&lt;br&gt;"-separated text. Tax names and amounts are collected from the root's Impuestos
    ''' and Complemento children, then stored as Desgloce* and TextLeyendaFiscal attributes on the
    ''' first Impuestos child and on a new cfdi:Impuestos element. Both the lowercase attribute
    ''' names (impuesto, importe, tasa) and the capitalized ones (Impuesto, Importe, TasaOCuota) are
    ''' read.
    ''' </summary>
    Public Function DesgloceImpuestos(ByVal strXmlOrigen As String) As XmlDocument
        Dim error_si_no As Boolean = False
        Dim xmldoc As New XmlDocument
        Dim timbrado As Boolean
        Dim nomtableNameEmisor As System.Xml.NameTable
        Dim nsmanagerEmisor As XmlNamespaceManager

        Dim impImporte As String = ""
        Dim impNombreImp As String = ""
        Dim strXMLtemp2 As New System.Text.StringBuilder

        Dim infoNombreImpTrasladado As String = ""
        Dim infoImporteTrasladado As String = ""

        Dim infoImporteLocalRetenido As String = ""
        Dim infoNombreImpLocalRetenido As String = ""
        Dim infoImporteLocalTrasladado As String = ""
        Dim infoNombreImpLocalTrasladado As String = ""
        Dim infoLeyendasFiscales As String = ""

        timbrado = False
        nomtableNameEmisor = New System.Xml.NameTable

        strXMLtemp2.Append(strXmlOrigen)
        xmldoc.XmlResolver = Nothing
        xmldoc.LoadXml(strXMLtemp2.ToString)
        nsmanagerEmisor = New XmlNamespaceManager(xmldoc.NameTable)
        nsmanagerEmisor.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3") ' Cfdi 3.3


        Dim elements As XmlNodeList


        ' Each direct child of the root is cast to XmlElement, so a comment among them makes the
        ' cast fail. Whitespace causes no failure because LoadXml discards insignificant
        ' whitespace by default.
        For Each nodeRoot1 As XmlElement In xmldoc.DocumentElement
            If nodeRoot1.LocalName.ToUpper = "IMPUESTOS" Then 'cambios cfdi33

                elements = nodeRoot1.ChildNodes
                For Each element1 As XmlNode In elements
                    If element1.LocalName.ToUpper.Equals("RETENCIONES") Then
                        For Each nodeRetencion As XmlNode In element1.ChildNodes
                            ' A lowercase impuesto attribute holds the tax name itself, which is
                            ' upper-cased and used as is. Otherwise the capitalized Impuesto holds
                            ' a code, and 001, 002 and 003 map to labels. Each name is
                            ' right-aligned to 10 characters and followed by "<br>", so "001-ISR"
                            ' gets three leading spaces.
                            If Not nodeRetencion.Attributes("impuesto") Is Nothing Then
                                impNombreImp += (nodeRetencion.Attributes("impuesto").Value.ToUpper).PadLeft(10, CChar(" ")) + "<br>"
                            Else
                                If nodeRetencion.Attributes("Impuesto").Value.Equals("001") Then
                                    impNombreImp += "001-ISR".PadLeft(10, CChar(" ")) + "<br>"
                                Else
                                    If nodeRetencion.Attributes("Impuesto").Value.Equals("002") Then
                                        impNombreImp += "002-IVA".PadLeft(10, CChar(" ")) + "<br>"
                                    Else
                                        If nodeRetencion.Attributes("Impuesto").Value.Equals("003") Then
                                            impNombreImp += "003-IEPS".PadLeft(10, CChar(" ")) + "<br>"
                                        End If
                                    End If
                                End If
                            End If
                            If Not nodeRetencion.Attributes("impuesto") Is Nothing Then
                                ' FormatNumber gives two decimals, a leading zero, parentheses for
                                ' negatives and digit grouping under the current culture, and
                                ' PadLeft then right-aligns the result to 12: with comma grouping,
                                ' "1500" becomes "1,500.00" preceded by four spaces.
                                impImporte += (FormatNumber(nodeRetencion.Attributes("importe").Value, 2, True, True, True)).PadLeft(12, CChar(" ")) + "<br>"
                            Else
                                impImporte += (FormatNumber(nodeRetencion.Attributes("Importe").Value, 2, True, True, True)).PadLeft(12, CChar(" ")) + "<br>"
                            End If
                        Next

                    End If
                    If element1.LocalName.ToUpper.Equals("TRASLADOS") Then
                        For Each nodeTraslado As XmlNode In element1.ChildNodes
                            If Not nodeTraslado.Attributes("impuesto") Is Nothing Then
                                ' Transferred taxes add their rate in parentheses, taken from tasa
                                ' in the lowercase form or TasaOCuota in the capitalized form.
                                ' Their amounts are padded to 20 rather than 12.
                                infoNombreImpTrasladado += (nodeTraslado.Attributes("impuesto").Value.ToUpper + "(" + nodeTraslado.Attributes("tasa").Value + ")").PadLeft(10, CChar(" ")) + "<br>"
                            Else
                                If nodeTraslado.Attributes("Impuesto").Value.Equals("001") Then
                                    infoNombreImpTrasladado = (infoNombreImpTrasladado + "001-ISR" + "(" + nodeTraslado.Attributes("TasaOCuota").Value + ")").PadLeft(10, CChar(" ")) + "<br>"
                                Else
                                    If nodeTraslado.Attributes("Impuesto").Value.Equals("002") Then
                                        infoNombreImpTrasladado = (infoNombreImpTrasladado + "002-IVA" + "(" + nodeTraslado.Attributes("TasaOCuota").Value + ")").PadLeft(10, CChar(" ")) + "<br>"
                                    Else
                                        If nodeTraslado.Attributes("Impuesto").Value.Equals("003") Then
                                            infoNombreImpTrasladado = (infoNombreImpTrasladado + "003-IEPS" + "(" + nodeTraslado.Attributes("TasaOCuota").Value + ")").PadLeft(10, CChar(" ")) + "<br>"
                                        End If
                                    End If
                                End If
                            End If


                            If Not nodeTraslado.Attributes("importe") Is Nothing Then
                                infoImporteTrasladado += (FormatNumber(nodeTraslado.Attributes("importe").Value, 2, True, True, True)).PadLeft(20, CChar(" ")) + "<br>"
                            Else
                                infoImporteTrasladado += (FormatNumber(nodeTraslado.Attributes("Importe").Value, 2, True, True, True)).PadLeft(20, CChar(" ")) + "<br>"
                            End If
                        Next
                    End If
                Next
            End If
            ' Local taxes and fiscal legends come from the Complemento child, using
            ' ImpLocRetenido, ImpLocTrasladado, TasadeTraslado, Importe and textoLeyenda exactly
            ' as spelled. Local tax names are padded to 22 and their amounts to 12, while legends
            ' are only upper-cased.
            If nodeRoot1.LocalName.ToUpper = "COMPLEMENTO" Then 'cambios cfdi33

                elements = nodeRoot1.ChildNodes
                For Each element1 As XmlNode In elements
                    If element1.LocalName.ToUpper.Equals("IMPUESTOSLOCALES") Then
                        For Each nodeImpLocal As XmlNode In element1.ChildNodes
                            If nodeImpLocal.LocalName.ToUpper.Equals("RETENCIONESLOCALES") Then
                                infoNombreImpLocalRetenido += nodeImpLocal.Attributes("ImpLocRetenido").Value.ToUpper.PadLeft(22, CChar(" ")) + "<br>"
                                infoImporteLocalRetenido += (FormatNumber(nodeImpLocal.Attributes("Importe").Value, 2, True, True, True)).PadLeft(12, CChar(" ")) + "<br>"
                            End If
                            If nodeImpLocal.LocalName.ToUpper.Equals("TRASLADOSLOCALES") Then
                                infoNombreImpLocalTrasladado += (nodeImpLocal.Attributes("ImpLocTrasladado").Value.ToUpper + "(" + nodeImpLocal.Attributes("TasadeTraslado").Value + ")").PadLeft(22, CChar(" ")) + "<br>"
                                infoImporteLocalTrasladado += (FormatNumber(nodeImpLocal.Attributes("Importe").Value, 2, True, True, True)).PadLeft(12, CChar(" ")) + "<br>"
                            End If
                        Next
                    End If
                    If element1.LocalName.ToUpper.Equals("LEYENDASFISCALES") Then
                        For Each nodeLeyenda As XmlNode In element1.ChildNodes
                            If nodeLeyenda.LocalName.ToUpper.Equals("LEYENDA") Then
                                infoLeyendasFiscales += nodeLeyenda.Attributes("textoLeyenda").Value.ToUpper + "<br>" 'cambios cfdi33
                            End If
                        Next
                    End If
                Next
            End If
        Next

        ' Each attrImp* and attrImpLoc* variable is named after the attribute it creates. The Ret
        ' ones are filled from Retenciones and the Tras ones from Traslados.
        Dim attrImpRetImpuesto As XmlAttribute = xmldoc.CreateAttribute("DesgloceImpRetImpuesto")
        Dim attrImpRetImporte As XmlAttribute = xmldoc.CreateAttribute("DesgloceImpRetImporte")

        Dim attrImpTrasImpuesto As XmlAttribute = xmldoc.CreateAttribute("DesgloceImpTrasImpuesto")
        Dim attrImpTrasImporte As XmlAttribute = xmldoc.CreateAttribute("DesgloceImpTrasImporte")

        Dim attrImpLocRetImpuesto As XmlAttribute = xmldoc.CreateAttribute("DesgloceImpLocRetImpuesto")
        Dim attrImpLocRetImporte As XmlAttribute = xmldoc.CreateAttribute("DesgloceImpLocRetImporte")

        Dim attrImpLocTrasImpuesto As XmlAttribute = xmldoc.CreateAttribute("DesgloceImpLocTrasImpuesto")
        Dim attrImpLocTrasImporte As XmlAttribute = xmldoc.CreateAttribute("DesgloceImpLocTrasImporte")

        Dim attrLeyendaFiscal As XmlAttribute = xmldoc.CreateAttribute("TextLeyendaFiscal")

        Dim attrTotalImpuestosRetenidos As XmlAttribute = xmldoc.CreateAttribute("TotalImpuestosRetenidos")
        Dim attrTotalImpuestosTrasladados As XmlAttribute = xmldoc.CreateAttribute("TotalImpuestosTrasladados")

        ' Every entry ended with "<br>", so the last four characters are cut to leave separators
        ' only between entries: "A<br>B<br>" becomes "A<br>B". Empty strings are kept as they are,
        ' since Substring with a negative length would throw.
        If impNombreImp.Length > 0 Then 'cambios cfdi33
            attrImpRetImpuesto.Value = impNombreImp.Substring(0, impNombreImp.Length - 4) 'Desgloce_ImpRet_Impuesto
            attrImpRetImporte.Value = impImporte.Substring(0, impImporte.Length - 4) 'Desgloce_ImpRet_Importe
        Else
            attrImpRetImpuesto.Value = impNombreImp 'Desgloce_ImpRet_Impuesto
            attrImpRetImporte.Value = impImporte 'Desgloce_ImpRet_Importe
        End If
        If infoNombreImpTrasladado.Length > 0 Then 'cambios cfdi33
            attrImpTrasImpuesto.Value = infoNombreImpTrasladado.Substring(0, infoNombreImpTrasladado.Length - 4) 'Desgloce_ImpTras_Impuesto
            attrImpTrasImporte.Value = infoImporteTrasladado.Substring(0, infoImporteTrasladado.Length - 4) 'Desgloce_ImpTras_Importe
        Else
            attrImpTrasImpuesto.Value = infoNombreImpTrasladado 'Desgloce_ImpTras_Impuesto
            attrImpTrasImporte.Value = infoImporteTrasladado 'Desgloce_ImpTras_Importe
        End If
        If infoNombreImpLocalRetenido.Length > 0 Then 'cambios cfdi33
            attrImpLocRetImpuesto.Value = infoNombreImpLocalRetenido.Substring(0, infoNombreImpLocalRetenido.Length - 4)
            attrImpLocRetImporte.Value = infoImporteLocalRetenido.Substring(0, infoImporteLocalRetenido.Length - 4)
        Else
            attrImpLocRetImpuesto.Value = infoNombreImpLocalRetenido
            attrImpLocRetImporte.Value = infoImporteLocalRetenido
        End If
        If infoNombreImpLocalTrasladado.Length > 0 Then 'cambios cfdi33
            attrImpLocTrasImpuesto.Value = infoNombreImpLocalTrasladado.Substring(0, infoNombreImpLocalTrasladado.Length - 4)
            attrImpLocTrasImporte.Value = infoImporteLocalTrasladado.Substring(0, infoImporteLocalTrasladado.Length - 4)
        Else
            attrImpLocTrasImpuesto.Value = infoNombreImpLocalTrasladado
            attrImpLocTrasImporte.Value = infoImporteLocalTrasladado
        End If

        If infoLeyendasFiscales.Length > 0 Then 'cambios cfdi33
            attrLeyendaFiscal.Value = infoLeyendasFiscales.Substring(0, infoLeyendasFiscales.Length - 4)
        Else
            attrLeyendaFiscal.Value = infoLeyendasFiscales
        End If

        ' Only the first Impuestos child of the root receives the attributes, as copies, since the
        ' originals go to the new node below. Exit For stops the search there.
        For Each nodeImps As XmlElement In xmldoc.DocumentElement
            If nodeImps.LocalName.ToUpper = "IMPUESTOS" Then  'cambios cfdi33
                nodeImps.Attributes.Append(attrImpRetImpuesto.Clone())
                nodeImps.Attributes.Append(attrImpRetImporte.Clone())
                nodeImps.Attributes.Append(attrImpTrasImpuesto.Clone())
                nodeImps.Attributes.Append(attrImpTrasImporte.Clone())
                nodeImps.Attributes.Append(attrImpLocRetImpuesto.Clone())
                nodeImps.Attributes.Append(attrImpLocRetImporte.Clone())
                nodeImps.Attributes.Append(attrImpLocTrasImpuesto.Clone())
                nodeImps.Attributes.Append(attrImpLocTrasImporte.Clone())
                nodeImps.Attributes.Append(attrLeyendaFiscal.Clone())
                Exit For
            End If
        Next

        ' The new element gets the qualified name cfdi:Impuestos in the cfd/3 namespace. It
        ' receives the original attribute objects, because only clones went to the existing node,
        ' together with TotalImpuestosRetenidos and TotalImpuestosTrasladados.
        Dim nodeImpuestos As XmlNode = xmldoc.CreateNode(XmlNodeType.Element, "cfdi:Impuestos", "http://www.sat.gob.mx/cfd/3")
        nodeImpuestos.Prefix = "cfdi"
        If Not timbrado Then

            nodeImpuestos.Attributes.Append(attrImpRetImpuesto)
            nodeImpuestos.Attributes.Append(attrImpRetImporte)
            nodeImpuestos.Attributes.Append(attrImpTrasImpuesto)
            nodeImpuestos.Attributes.Append(attrImpTrasImporte)
            nodeImpuestos.Attributes.Append(attrImpLocRetImpuesto)
            nodeImpuestos.Attributes.Append(attrImpLocRetImporte)
            nodeImpuestos.Attributes.Append(attrImpLocTrasImpuesto)
            nodeImpuestos.Attributes.Append(attrImpLocTrasImporte)
            nodeImpuestos.Attributes.Append(attrLeyendaFiscal)
            nodeImpuestos.Attributes.Append(attrTotalImpuestosRetenidos)
            nodeImpuestos.Attributes.Append(attrTotalImpuestosTrasladados)

            ' InsertBefore with the root's last child puts the new node just ahead of that final
            ' child. If the root has no children, LastChild is Nothing and InsertBefore appends
            ' the node instead.
            xmldoc.DocumentElement.InsertBefore(nodeImpuestos, xmldoc.DocumentElement.LastChild)
        End If

        ' The caller receives the modified XmlDocument rather than a string, and strXmlOrigen
        ' itself is not changed.
        Return xmldoc

    End Function

End Class
