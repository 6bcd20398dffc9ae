''' <summary>
''' Holds one module-level dictionary, giving shared state for the whole process.
''' </summary>
Public Module Data
    ''' <summary>
    ''' Outer string key selects an inner map from string keys to byte arrays.
    ''' </summary>
    Public PDFPagosPorUsuario As New Dictionary(Of String, Dictionary(Of String, Byte()))
End Module
