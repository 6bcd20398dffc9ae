' Plain stand-in for Crystal Reports (not served by any registry): ExportToDisk writes a plain
' one-page PDF that lists the values of the data set given to SetDataSource.
Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        PortableDocFormat = 5
    End Enum
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Implements IDisposable
        Private _datos As DataSet

        ''' <summary>
        ''' Load ignores the file name; Crystal Reports opens that report file here.
        ''' </summary>
        Public Sub Load(filename As String)
        End Sub

        Public Sub SetDataSource(dataSet As DataSet)
            _datos = dataSet
        End Sub

        ''' <summary>
        ''' The format argument is ignored: unlike Crystal Reports, which renders the loaded report
        ''' in that format, this always writes a text-only PDF of the data set's values.
        ''' </summary>
        Public Sub ExportToDisk(formatType As [Shared].ExportFormatType, fileName As String)
            Dim texto As New Text.StringBuilder("BT /F1 9 Tf 40 800 Td 11 TL")
            For Each tabla As DataTable In _datos.Tables
                For Each fila As DataRow In tabla.Rows
                    For Each columna As DataColumn In tabla.Columns
                        Dim valor As String = tabla.TableName & "." & columna.ColumnName & ": " & fila(columna).ToString()
                        texto.Append(" (" & valor.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
                    Next
                Next
            Next
            texto.Append(" ET")
            Dim objetos As String() = {"<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 5 0 R >> >> /Contents 4 0 R >>",
                "<< /Length " & texto.Length & " >>" & vbLf & "stream" & vbLf & texto.ToString() & vbLf & "endstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
            Dim posiciones As New List(Of Integer)
            For i As Integer = 0 To objetos.Length - 1
                posiciones.Add(pdf.Length)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objetos(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objetos.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each p As Integer In posiciones
                pdf.Append(p.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer << /Size " & (objetos.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            IO.File.WriteAllBytes(fileName, Text.Encoding.GetEncoding(1252).GetBytes(pdf.ToString()))
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
