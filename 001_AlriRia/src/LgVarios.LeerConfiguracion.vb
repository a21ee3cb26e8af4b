' Builds two tab-separated text tables of a company's withholding and account settings, one row
' per setting, with rows separated by line feeds. Each row holds four fields: a sequence number, a
' Spanish label, a value, and the fixed image path "images/borrar.png". Both functions build the
' settings file path as Datosdir & Empresa & ".nst" and fill value fields by passing a key and
' that path to Main1.GET_TOTAL. The second function also joins account codes taken from the
' caller's CtaDIva array. The two functions share no state and can be called in any order.
Partial Module LgVarios
    Public Function LEERCONFIGURACIONRETENCIONES(ByVal Empresa As String, ByVal Datosdir As String) As String

        Dim rFic As New System.Text.StringBuilder
        ' The parts are joined with no separator, so Datosdir must already end in a path
        ' separator; for example "datos\" and "001" give "datos\001.nst".
        Dim FICHERO = Datosdir & Empresa & ".nst"
        ' The same image path closes every row, so each row has exactly four tab-separated fields.
        Dim image = "images/borrar.png"
        ' Row layout is number, tab, label, tab, GET_TOTAL result, tab, image, then vbLf. The
        ' numbers run 1 to 18 in the order the rows are appended.
        rFic.Append("1")
        rFic.Append(vbTab)
        rFic.Append("Clave A. Empleados por cuenta ajena")
        rFic.Append(vbTab)
        ' The GET_TOTAL result is appended as returned, with no trimming or comma cleanup, unlike
        ' in LEERCONFIGURACIONNATURALEZA.
        rFic.Append(Main1.GET_TOTAL("ClaveA", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("2")
        rFic.Append(vbTab)
        rFic.Append("Clave B. Pensionistas")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveB", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("3")
        rFic.Append(vbTab)
        rFic.Append("Clave C. Prestaciones o subsidios por desempleo")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveC", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("4")
        rFic.Append(vbTab)
        rFic.Append("Clave D. Prestaciones pago único")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveD", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("5")
        rFic.Append(vbTab)
        rFic.Append("Clave E. Consejeros y administradores")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveE", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("6")
        rFic.Append(vbTab)
        rFic.Append("Clave F. Cursos, conferencias, seminarios y similares")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveF", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("7")
        rFic.Append(vbTab)
        rFic.Append("Clave G. Profesionales")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveG", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("8")
        rFic.Append(vbTab)
        rFic.Append("Clave H. Agricolas, ganaderas y forestales")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveH", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("9")
        rFic.Append(vbTab)
        rFic.Append("Clave I. Art.75.2 B (propiedad intelectual,etc)")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveI", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("10")
        rFic.Append(vbTab)
        rFic.Append("Clave J. Cesión de derechos de imagen (art.92.8)")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveJ", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)


        rFic.Append("11")
        rFic.Append(vbTab)
        rFic.Append("Clave K. Subclave 02. Aprovechamientos forestales")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveK", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("12")
        rFic.Append(vbTab)
        rFic.Append("Clave L. Rentas exentas y dietas...")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ClaveL", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("13")
        rFic.Append(vbTab)
        rFic.Append("Base en especie")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("Especie", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)


        rFic.Append("14")
        rFic.Append(vbTab)
        rFic.Append("Retención en especie")
        rFic.Append(vbTab)
        ' The key here is "Ret_especie", while row 13 above uses "Especie". Each row reads its own
        ' key.
        rFic.Append(Main1.GET_TOTAL("Ret_especie", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("15")
        rFic.Append(vbTab)
        rFic.Append("Gastos")
        rFic.Append(vbTab)
        ' "GastosRet" is also read for row 9, "Gastos Deducibles", in LEERCONFIGURACIONNATURALEZA.
        rFic.Append(Main1.GET_TOTAL("GastosRet", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)


        ' From this row on, the keys are upper-case words rather than "Clave" plus a letter. Row
        ' 16's label says Clave R, but the key is "ARRENDAMIENTOS".
        rFic.Append("16")
        rFic.Append(vbTab)
        rFic.Append("Clave R. Arrendamientos")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("ARRENDAMIENTOS", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("17")
        rFic.Append(vbTab)
        rFic.Append("Clave S. Socios")
        rFic.Append(vbTab)
        rFic.Append(Main1.GET_TOTAL("SOCIOS", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        rFic.Append("18")
        rFic.Append(vbTab)
        rFic.Append("Clientes")
        rFic.Append(vbTab)
        ' "CLIENTES" is also the key behind row 7, "Retenciones Cliente/Deudores", in the other
        ' function.
        rFic.Append(Main1.GET_TOTAL("CLIENTES", FICHERO))
        rFic.Append(vbTab)
        rFic.Append(image)
        ' The last row gets no trailing vbLf, so splitting the result on vbLf gives exactly 18
        ' elements.
        Return rFic.ToString

    End Function
    ''' <summary>
    ''' CtaDIva is read only at first indexes 0 to 5 and second indexes 0 to 9. A smaller array
    ''' throws IndexOutOfRangeException. Rows 1 to 6 are built from the array, and rows 7 to 13 from
    ''' GET_TOTAL.
    ''' </summary>
    Public Function LEERCONFIGURACIONNATURALEZA(ByVal Empresa As String, ByVal Datosdir As String, ByVal CtaDIva(,) As String) As String
        Dim rFic As New System.Text.StringBuilder
        Dim FichNomcta = Datosdir & Empresa & ".nst"
        Dim image = "images/borrar.png"
        Dim i As Integer = 0
        Dim cuentas As String = ""
        cuentas = ""
        i = 0
        ' Do...Loop Until runs the body before testing, so i takes the values 0 to 9, exactly ten
        ' slots per column.
        Do
            ' Trim of Nothing gives an empty string, so Nothing and blank slots are skipped. Kept
            ' codes are appended untrimmed, each followed by a comma. For example, "430", "",
            ' "431" become "430,431,".
            If Trim(CtaDIva(4, i)) <> "" Then cuentas = cuentas & CtaDIva(4, i) & ","
            i = i + 1
        Loop Until i >= 10

        ' This drops the trailing comma: "430,431," has length 8, so Mid keeps the first 7
        ' characters, giving "430,431". If every slot was blank, cuentas is "", Right returns "",
        ' and the field stays empty.
        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("1")
        rFic.Append(vbTab)
        rFic.Append("Identificativas Cliente/Deudores")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)
        cuentas = ""
        i = 0
        Do
            ' Row 2 reads column 1 of the array. The columns are used out of order: rows 1 to 6
            ' read columns 4, 1, 5, 2, 3, 0.
            If Trim(CtaDIva(1, i)) <> "" Then cuentas = cuentas & CtaDIva(1, i) & ","
            i = i + 1
        Loop Until i >= 10

        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("2")
        rFic.Append(vbTab)
        rFic.Append("Identificativas Proveedores/Acreedores")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)

        ' The vbLf that ends row 2 sits apart from the other appends, but every row here still
        ' ends with one.
        rFic.Append(vbLf)
        cuentas = ""
        i = 0
        Do
            ' Column 5 feeds the "Ingresos" row. The same ten-slot join and comma strip repeat for
            ' each column.
            If Trim(CtaDIva(5, i)) <> "" Then cuentas = cuentas & CtaDIva(5, i) & ","
            i = i + 1
        Loop Until i >= 10

        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("3")
        rFic.Append(vbTab)
        rFic.Append("Ingresos")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        cuentas = ""
        i = 0
        Do
            ' Column 2 feeds the "Gastos" row. This differs from the "GastosRet" value in row 9,
            ' which comes from GET_TOTAL.
            If Trim(CtaDIva(2, i)) <> "" Then cuentas = cuentas & CtaDIva(2, i) & ","
            i = i + 1
        Loop Until i >= 10

        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("4")
        rFic.Append(vbTab)
        rFic.Append("Gastos")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        cuentas = ""
        i = 0
        Do
            ' Column 3 feeds "Impuesto Repercutido", and column 0 below feeds "Impuesto
            ' Soportado".
            If Trim(CtaDIva(3, i)) <> "" Then cuentas = cuentas & CtaDIva(3, i) & ","
            i = i + 1
        Loop Until i >= 10

        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("5")
        rFic.Append(vbTab)
        rFic.Append("Impuesto Repercutido")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        cuentas = ""
        i = 0
        Do
            If Trim(CtaDIva(0, i)) <> "" Then cuentas = cuentas & CtaDIva(0, i) & ","
            i = i + 1
        Loop Until i >= 10

        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("6")
        rFic.Append(vbTab)
        rFic.Append("Impuesto Soportado")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)


        ' From here, each value is a GET_TOTAL result, trimmed first. Trimming lets the Right test
        ' see a comma hidden behind trailing spaces, so "472, " becomes "472," and then "472".
        cuentas = Trim(Main1.GET_TOTAL("CLIENTES", FichNomcta))
        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("7")
        rFic.Append(vbTab)
        rFic.Append("Retenciones Cliente/Deudores")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        ' The key "Cuenta Retencion" contains a space and is passed exactly as written.
        cuentas = Trim(Main1.GET_TOTAL("Cuenta Retencion", FichNomcta))
        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("8")
        rFic.Append(vbTab)
        rFic.Append("Retenciones Proveedores/Acreedores")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        ' This is the same "GastosRet" key as row 15 of LEERCONFIGURACIONRETENCIONES. Here one
        ' trailing comma is also removed.
        cuentas = Trim(Main1.GET_TOTAL("GastosRet", FichNomcta))
        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("9")
        rFic.Append(vbTab)
        rFic.Append("Gastos Deducibles")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        ' Only a single trailing comma is removed. A value ending in ",," keeps one comma.
        cuentas = Trim(Main1.GET_TOTAL("CtasBancos", FichNomcta))
        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("10")
        rFic.Append(vbTab)
        rFic.Append("Bancos")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)


        cuentas = Trim(Main1.GET_TOTAL("CtasSuplidos", FichNomcta))
        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("11")
        rFic.Append(vbTab)
        rFic.Append("Suplidos")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        cuentas = Trim(Main1.GET_TOTAL("CtasMetalico", FichNomcta))
        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("12")
        rFic.Append(vbTab)
        rFic.Append("Metálico")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        ' Row 13 is the last row. Its label is "Analitica" and its key is "CtasAnalitica".
        cuentas = Trim(Main1.GET_TOTAL("CtasAnalitica", FichNomcta))
        If Right(cuentas, 1) = "," Then cuentas = Mid(cuentas, 1, Len(Trim(cuentas)) - 1)
        rFic.Append("13")
        rFic.Append(vbTab)
        rFic.Append("Analitica")
        rFic.Append(vbTab)
        rFic.Append(cuentas)
        rFic.Append(vbTab)
        rFic.Append(image)
        rFic.Append(vbLf)

        ' Unlike LEERCONFIGURACIONRETENCIONES, every row including the last ends with vbLf.
        ' Splitting on vbLf therefore gives 13 rows plus one empty final element.
        Return rFic.ToString

    End Function
End Module
