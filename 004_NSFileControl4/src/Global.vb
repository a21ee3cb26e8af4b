Imports System.Text
Module [Global]
    'Vars usadas mediante el manejador de tablas
    '----------------------------------------------
    Public Encod As Encoding
    '-------------------------------------------------------------------
    Public Enum MEditMode As Integer
        adEditNone = 0
        adEditInProgress = 1
        adEditAdd = 2
        adEditDelete = 4
    End Enum
    Public Enum SeekEnum As Integer
        adseekfirsteq = &H1  '= This flag instructs the Seek function to find the first key Equal to needle. 
        adSeekLastEQ = &H2    '= This flag IS ignored by NSI. 
        adSeekAfterEQ = &H4 '= This flag instructs the Seek function to find the Next key after needle If an exact match To needle Is Not found.
        adSeekAfter = &H8    '= This flag instructs the Seek function to find the next key after needle even if an exact match to needle is found.
        adSeekBeforeEQ = &H10 '= This flag instructs the Seek function to find the key before needle. If an exact match to needle is found, it is returned. 
        adSeekBefore = &H20   '= This flag instructs the Seek function to find the key before needle even if needle is found.
    End Enum
    Public Enum DataType As Integer
        Simple = 0
    End Enum
    Public Enum NSFileErroIdx As Integer
        NO_ERRO = 0
        KeyToDeleteNotFound = 12
    End Enum
    Public Enum NSVars As Integer
        Ascii = 0
        NSShort = 1
        NSSingle = 2
        NSDouble = 3
        NSInt32 = 4
        Fecha = 5
        SingleD = 6
        DoubleD = 7
        RellenoCeros = 8
        NSByte = 9
        AsciiNM = 10
        ShortNM = 11
        SingleNM = 12
        DoubleNM = 13
        Int32NM = 14
        FechaNM = 15
        SingleDNM = 16
        DoubleDNM = 17
        RellenoCerosNM = 18
        Archivo = 19
        Cuenta = 20
        Password = 21
        Iva = 22
        Mes = 23
        Diario = 24
        SeleccionMultiple = 25
        ArchivoGrabar = 26
        ArchivoAbrir = 27
        AbrirEmpresa = 28
        GrabarEmpresa = 29
        Checkbox = 30
        Opcion = 31
        Monedas = 32
        Fuentes = 33
        Impresoras = 34
        CuentasAlternas = 35
        CentrosDeCosto = 36
        Cartera = 40
        Concepto = 41
        Canal = 42
        Pais = 43
        Canal2 = 44
        SeleccionMultipleNumerada = 49
        Etiqueta = 50
        Base = 51
        Cuota = 52
        Total = 53
        Titulo = 54
        Nif = 55
        CuentaCorriente = 56
        Colores = 57
        Referencia = 58
        TituloDatos = 59
        Directorio = 60
        Punteo = 61
        Memo = 62
        NSHref = 63
        Numerador = 63
        Alineación = 64
        DateTimeStamp = 65
        UploadArchivo = 66
        Hyperlink = 67
        email = 68
        PDF = 74
        PDF_XL = 94
        JPG = 75
        NSAsiento = 76
        EditarHTML = 77
        NoFactura = 78
        SinDecimales = 80
        UnDecimal = 81
        DosDecimales = 82
        TresDecimales = 83
        CuatroDecimales = 84
        CincoDecimales = 85
    End Enum

    '-------------------------------------------------------------------
End Module
