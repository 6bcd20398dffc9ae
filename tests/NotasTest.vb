Imports System.Net.Http
Imports Xunit

''' <summary>Credit notes, invoices settled without a receipt, the welcome image and the encrypted link.</summary>
Public Class NotasTest
    ''' <summary>An invoice (status 1) or credit note (6) with the balance given; answers its id.</summary>
    Private Shared Function Documento(estatus As Integer, saldo As Integer, moneda As String) As String
        ' With -Atq psql prints only the bare id from the returning clause, which Sql trims and
        ' returns; total and balance start equal.
        Return Web.Sql($"insert into dbo.""CO001_Principal"" (""001serie"", ""001estatusId"", ""001total"", ""001saldo"", ""001moneda"") values ('T', {estatus}, {saldo}, {saldo}, '{moneda}') returning ""001facturaId""")
    End Function

    Private Shared Function Saldo(id As String) As String
        Return Web.Sql($"select ""001saldo"" from dbo.""CO001_Principal"" where ""001facturaId"" = {id}")
    End Function

    <Fact>
    Public Sub NotasSeAplicanYSeListan()
        Dim sesion = Web.Usuario("1")
        ' A 30 MXN credit note, a 100 MXN invoice and a 50 USD invoice.
        Dim nota = Documento(6, 30, "MXN"), factura = Documento(1, 100, "MXN"), facturaUsd = Documento(1, 50, "USD")
        Assert.Contains("""ID"":""" & nota & """", sesion.Envia("loadNotas"))
        ' Applying 20 of the note takes the MXN invoice from 100 to 80 and leaves 10 on the note.
        Assert.Contains("success:true", sesion.Envia("aplicarNotasFactura", "notaCredito", nota & "&20&&&30&&MXN|", "factura", factura & "&100&&&MXN|"))
        ' The note's last 10 goes to the USD invoice, whose record carries 20; 10 / 20 = 0.5 takes
        ' the invoice from 50 to 49.50 and the note to 0.
        Assert.Contains("success:true", sesion.Envia("aplicarFacturasNota", "nota", nota & "&10&MXN|", "factura", facturaUsd & "&0.5&20&50&USD|"))
        Assert.Equal({"80.00", "49.50", "0.00"}, {Saldo(factura), Saldo(facturaUsd), Saldo(nota)})
        ' Filtered by facId, the applied note is listed with ID as a bare number, not quoted the
        ' way loadNotas gives it.
        Assert.Contains("""ID"":" & nota & ",", sesion.Envia("loadVNotas", "start", "0", "limit", "50", "sort", "NOTAID", "dir", "ASC", "facId", factura))
    End Sub

    <Fact>
    Public Sub NotasRechazaMontosMayoresYFaltaDeTipoDeCambio()
        Dim sesion As New Web()
        ' Each rejection comes from an anonymous session with ids 1 and 2 that this test never
        ' creates: 200 asked against an invoice balance of 100, a USD note on an MXN invoice with
        ' no exchange rate given, 40 against a note balance of 30, and 20 asked of a note holding
        ' 10.
        Assert.Contains("no puede ser mayor al Saldo de la Factura", sesion.Envia("aplicarNotasFactura", "notaCredito", "1&200&&&300&&MXN|", "factura", "2&100&&&MXN|"))
        Assert.Contains("capturar el tipo de cambio", sesion.Envia("aplicarNotasFactura", "notaCredito", "1&20&&&30&&USD|", "factura", "2&100&&&MXN|"))
        Assert.Contains("es mayor al saldo de la misma", sesion.Envia("aplicarNotasFactura", "notaCredito", "1&40&&&30&&MXN|", "factura", "2&100&&&MXN|"))
        Assert.Contains("mayor al Saldo de la Nota", sesion.Envia("aplicarFacturasNota", "nota", "1&10&MXN|", "factura", "2&20&&50&MXN|"))
    End Sub

    <Fact>
    Public Sub FacturaSaldadaSinComplemento()
        Dim sesion = Web.Usuario("1")
        Dim factura = Documento(1, 100, "MXN")
        Assert.Contains("success:true", sesion.Envia("insSaldarSinComplemento", "facturaid", factura, "motivoId", "1", "fecSaldada", "2025/01/02", "fecAplicada", "2025/01/03",
                                                  "Comentario", "sin complemento", "Monto", "100", "Usuario", sesion.Nombre))
        Assert.Contains("""FECHASALDADA"":""2025/01/02""", sesion.Envia("loadFSaldada", "start", "0", "limit", "50", "sort", "ID", "dir", "ASC", "facId", factura))
    End Sub

    <Fact>
    Public Sub ImagenDeBienvenidaSeGuardaYSeLee()
        Dim sesion = Web.Usuario("1")
        ' A GUID's 16 random bytes make each run's upload distinct, so the read-back, base64
        ' inside single quotes, can match only this run's content.
        Dim imagen As Byte() = Guid.NewGuid().ToByteArray()
        Assert.Contains("success:true", sesion.EnviaArchivo("uploadImgBienvenida", "imagen", "bienvenida.png", imagen))
        Assert.Contains("bytes:'" & Convert.ToBase64String(imagen) & "'", sesion.Envia("loadImgBienvenida"))
    End Sub

    <Fact>
    Public Sub ImagenRechazaTamanioYExtension()
        Dim sesion As New Web()
        ' New Byte(n) holds n + 1 bytes: 5 * 1048576 + 2049 = 5244929, just over 5 MiB.
        Assert.Contains("excede el tama", sesion.EnviaArchivo("uploadImgBienvenida", "imagen", "grande.png", New Byte(5 * 1048576 + 2048) {}))
        Assert.Contains("extension incorrecta", sesion.EnviaArchivo("uploadImgBienvenida", "imagen", "imagen.txt", {1}))
    End Sub

    <Fact>
    Public Sub LigaCifradaIniciaSesion()
        Dim sesion = Web.Usuario("1")
        ' Element 1 of the split is the link between the reply's first two single quotes; param2
        ' is today's month and day followed by 1.
        Dim liga = sesion.Envia("encriptarParams", "param1", "opc|" & sesion.Nombre, "param2", Date.Now.ToString("MMdd") & "1").Split("'"c)(1)
        ' A session that never signed in shows the user's name after opening the link, so the link
        ' alone signs in.
        Assert.Contains("<span id=""usuario"">" & sesion.Nombre & "</span>", New Web().Texto("MenuPrincipal.aspx?optAuto=" & liga))
    End Sub

    <Fact>
    Public Sub LigaSinUsuarioONoCifradaNoIniciaSesion()
        Dim sesion = Web.Usuario("1")
        Dim sello = Date.Now.ToString("MMdd") & "1"
        ' One link is encrypted but has no user name after the bar, the other names the user but
        ' is not encrypted; both must be refused.
        For Each liga In {sesion.Envia("encriptarParams", "param1", "opc|", "param2", sello).Split("'"c)(1), "opc|" & sesion.Nombre & "|" & sello}
            Assert.Contains("<h1>Acceso denegado</h1>", New Web().Texto("MenuPrincipal.aspx?optAuto=" & liga))
        Next
    End Sub
End Class
