''' <summary>
''' Fills an .xlsx workbook of VBADir with the program's CN(...) formulas, the way
''' H_varios.ProcesarExcelHoja does for .xls books, and leaves the filled copy in Tempdir.
''' </summary>
Friend Class ExcelVBA
    Public DatosDir As String
    Public Empresa As String
    Public VBADir As String
    Public AppPath As String
    Public Tempdir As String

    ''' <summary>
    ''' Modo 0 (EXCEL) and 1 (menu 386, m holding the values of the book's "Datos" menu) return the
    ''' full path of the filled copy, or the "MENU:" text when the book asks for values first. Modo 2
    ''' (ratios) returns the copy's name within Tempdir. Failures come back as "ERROR ..." text.
    ''' </summary>
    Public Function ProcesarExcelVBA(ByVal Archivo As String, ByVal Modo As Integer, ByVal m As Menu) As String
        Dim H As New H_varios With {.DatosDir = DatosDir, .Empresa = LgVarios.m_Separate(Empresa), .VBADir = VBADir}
        If m IsNot Nothing AndAlso m.Empresa <> "" Then H.Empresa = m.Empresa.Substring(m.Empresa.LastIndexOf("\") + 1)
        Dim Hojas(5) As String
        Dim Resultado As String = H.ProcesarExcelHoja(H.Empresa, Archivo, Tempdir, Hojas, m)
        If Modo = 2 AndAlso Resultado.StartsWith(Tempdir) Then Return Resultado.Substring(Tempdir.Length)
        Return Resultado
    End Function
End Class
