' Stand-in for Jayrock.Json's JsonTextWriter (not served by any registry): writes JSON text to a TextWriter.
Namespace Jayrock.Json
    Public Class JsonTextWriter
        Implements IDisposable
        Private ReadOnly _writer As IO.TextWriter
        Private ReadOnly _first As New Stack(Of Boolean)
        Private _afterMember As Boolean

        Public Sub New(writer As IO.TextWriter)
            _writer = writer
        End Sub

        Private Sub Separa()
            If _afterMember Then
                _afterMember = False
            ElseIf _first.Count > 0 Then
                If Not _first.Pop() Then _writer.Write(",")
                _first.Push(False)
            End If
        End Sub

        Private Sub Abre(c As String)
            Separa()
            _writer.Write(c)
            _first.Push(True)
        End Sub

        Private Sub Cierra(c As String)
            _first.Pop()
            _writer.Write(c)
        End Sub

        Public Sub WriteStartObject()
            Abre("{")
        End Sub
        Public Sub WriteEndObject()
            Cierra("}")
        End Sub
        Public Sub WriteStartArray()
            Abre("[")
        End Sub
        Public Sub WriteEndArray()
            Cierra("]")
        End Sub

        Public Sub WriteMember(name As String)
            Separa()
            _writer.Write(Texto(name) & ":")
            _afterMember = True
        End Sub

        Public Sub WriteString(value As String)
            Separa()
            _writer.Write(Texto(value))
        End Sub

        Public Sub WriteNumber(value As String)
            Separa()
            _writer.Write(If(String.IsNullOrEmpty(value), "0", value))
        End Sub

        Private Shared Function Texto(value As String) As String
            Dim sb As New Text.StringBuilder("""")
            For Each ch As Char In If(value, String.Empty)
                Select Case ch
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case ControlChars.Lf : sb.Append("\n")
                    Case ControlChars.Cr : sb.Append("\r")
                    Case ControlChars.Tab : sb.Append("\t")
                    Case Else
                        If AscW(ch) < 32 Then sb.AppendFormat("\u{0:x4}", AscW(ch)) Else sb.Append(ch)
                End Select
            Next
            Return sb.Append("""").ToString()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _writer.Flush()
        End Sub
    End Class

    Namespace Conversion
        ' Imported by the pages; nothing of it is used.
        Friend Module Vacio
        End Module
    End Namespace
End Namespace
