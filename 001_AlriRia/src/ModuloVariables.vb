' Defines a numbered set of kinds used to tag values, and several fixed-layout records whose
' string fields have set lengths. VBFixedString sets how many characters each string takes when a
' structure is written or read with the Visual Basic file functions. MarshalAs ByValTStr sets the
' inline size of each string when the structure is marshaled to unmanaged memory. A record's
' layout comes from the order and size of its fields, so reordering or resizing a member changes
' what any reader or writer of that record sees.
Imports System.Runtime.InteropServices
Module nsenums

    ''' <summary>
    ''' Each member has an explicit number, and the sequence has gaps (37 to 40, 44 to 50, 85 to 90,
    ''' then the 100, 206, 400 and 500 ranges). A new member therefore needs a number that is not
    ''' already taken, not simply the next integer.
    ''' </summary>
    Public Enum NSVars
        Ascii = 0
        NSShort = 1
        NSSingle = 2
        NSDouble = 3
        NSInteger = 4
        Fecha = 5
        SingleD = 6
        DoubleD = 7
        RellenoCeros = 8
        NSByte = 9
        ''' <summary>
        ''' Values 10 through 18 mirror values 0 through 8, each with an NM suffix and exactly 10
        ''' higher. For example, Fecha is 5 and FechaNM is 15, and RellenoCeros is 8 and
        ''' RellenoCerosNM is 18.
        ''' </summary>
        AsciiNM = 10
        ShortNM = 11
        SingleNM = 12
        DoubleNM = 13
        IntegerNM = 14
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
        Presupuestos = 37
        Cartera = 40
        Concepto = 41
        Canal = 42
        Pais = 43
        Canal2 = 44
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
        Numerador = 63
        Alineación = 64
        DateTimeStamp = 65
        UploadArchivo = 66
        Hyperlink = 67
        email = 68
        Notas = 69
        BalanceEspecial = 70
        SalidaA = 71
        Contrapartida = 72
        CarpetaSelvoRio = 73
        NSImagen = 74
        PDF = 74
        JPG = 75
        NSAsiento = 76
        EditarHTML = 77
        NumeroFactura = 78
        ClaveOperacion = 79
        ''' <summary>
        ''' SinDecimales through CincoDecimales run consecutively from 80 to 85, one step per
        ''' member.
        ''' </summary>
        SinDecimales = 80
        UnDecimal = 81
        DosDecimales = 82
        TresDecimales = 83
        CuatroDecimales = 84
        CincoDecimales = 85
        MedioPago = 90
        CuentaCriterioCaja = 91
        Scan = 100
        TipoFactura = 206
        ConceptoIngreso = 207
        ConceptoGasto = 208
        CuentaconExtracto = 400
        VencimientosCartera = 401
        NombreEmpresa = 402
        NifEmpresa = 403
        PagoAnticipadoArt25 = 404
        TipoBienArt25 = 405
        Imagen = 500
        Combo = 501
        UploadArchivoExcel = 502
    End Enum
End Module

''' <summary>
''' Byte fields alternate with fixed strings, so in file I/O each Byte takes one position and each
''' string takes its VBFixedString length.
''' </summary>
Structure ConfigAmortX
    Public CodigoAutomatico As Byte
    Public SumaAnterior As Byte
    Public Contabilizar As Byte
    Public CuentaActivo As Byte
    <VBFixedString(7), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public DatosCuentaActivo As String
    Public CuentaAmortizacion As Byte
    <VBFixedString(10), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public DatosCuentaAmortizacion As String
    Public CuentaGastos As Byte
    <VBFixedString(10), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public DatosCuentaGastos As String
    Public DigitosSubtotal As Byte
End Structure

''' <summary>
''' This structure has no MarshalAs attributes, so only the VBFixedString lengths shape it in file
''' I/O. That gives 21 + 2 + 2 = 25 characters, followed by two Singles.
''' </summary>
Structure IV
    <VBFixedString(21)>
    Public Descripcion As String
    <VBFixedString(2)>
    Public ClaveOp As String
    <VBFixedString(2)>
    Public ClaveOp2 As String
    Public Imp As Single
    Public Recargo As Single
End Structure

''' <summary>
''' The six fixed strings total 35 + 5 + 30 + 30 + 15 + 10 = 125 characters, with a Decimal between
''' Provincia and nif. ByValTStr counts the terminating null within SizeConst, so a marshaled string
''' holds one character fewer than its size, for example at most 34 characters for direccion.
''' </summary>
Structure Tot2
    <VBFixedString(35)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=35)>
    Public direccion As String
    <VBFixedString(5)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)>
    Public CP As String
    <VBFixedString(30)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=30)>
    Public poblacion As String
    <VBFixedString(30)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=30)>
    Public Provincia As String
    ''' <summary>
    ''' Decimal keeps the amount exact in base ten, unlike the Single amounts in IV.
    ''' </summary>
    Public capital_social As Decimal
    <VBFixedString(15)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=15)>
    Public nif As String
    <VBFixedString(10)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=10)>
    Public Ref As String
End Structure

''' <summary>
''' This record mixes fixed strings, Bytes, Singles, Doubles, a Short and Integers. Each field's
''' position depends on every field before it, so inserting or resizing a field in the middle shifts
''' everything after it.
''' </summary>
Structure XTotal
    <VBFixedString(2)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public Comun As String
    Public Analitica As Byte
    Public Canal As Byte
    Public AcreedorPresu As Byte
    <VBFixedString(20)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20)>
    Public EFECTOS1 As String
    <VBFixedString(5)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)>
    Public nivel As String
    <VBFixedString(4)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=4)>
    Public aux As String
    <VBFixedString(1)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)>
    Public IvaIgic As String
    <VBFixedString(6)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=6)>
    Public ContadorAnalitica As String
    Public apuntes As Single
    Public PAGINAS As Single
    ''' <summary>
    ''' These four Doubles sit next to each other, and each takes 8 bytes in file I/O, so together
    ''' they occupy 32 consecutive bytes.
    ''' </summary>
    Public CARGOSA As Double
    Public ABONOSA As Double
    Public CARGOSD As Double
    Public ABONOSD As Double
    <VBFixedString(1)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)>
    Public BORRADOR As String
    <VBFixedString(3)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=3)>
    Public CanalActivo As String
    <VBFixedString(2)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public LINEAS As String
    <VBFixedString(2)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public COMPRIMIDO As String
    <VBFixedString(2)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public mes As String
    <VBFixedString(2)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public Año As String
    <VBFixedString(1)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)>
    Public CLAVE4 As String
    <VBFixedString(1)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)>
    Public CHECK As String
    <VBFixedString(4)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=4)>
    Public PASSWORD1 As String
    <VBFixedString(4)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=4)>
    Public PASSWORD2 As String
    <VBFixedString(1)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)>
    Public AUTOMATICO As String
    <VBFixedString(1)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)>
    Public AVISOS As String
    <VBFixedString(1)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)>
    Public ACTUALIZADO As String
    <VBFixedString(20)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20)>
    Public EFECTOS2 As String
    <VBFixedString(6)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=6)>
    Public DOCUMENTO As String
    Public MONTH_CHECK As Byte
    <VBFixedString(7)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=7)>
    Public CuentaCanal As String
    <VBFixedString(6)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=6)>
    Public FechaLimite As String
    Public PresupuestoAnalitico As Byte
    Public MostrarEmpresas As Byte
    ''' <summary>
    ''' This is the only Short in the record, so it takes 2 bytes where the neighbouring flags take
    ''' 1.
    ''' </summary>
    Public MinutosDesdeUltimaCopia As Short
    Public CarteraUltimaPenultima As Byte
    Public CanalAlfa As Byte
    Public Referencia As Byte
    ''' <summary>
    ''' Each of these three Integers takes 4 bytes, so together they occupy 12 consecutive bytes
    ''' between the Byte fields and NULL3.
    ''' </summary>
    Public Contador1 As Integer
    Public Contador2 As Integer
    Public Contador3 As Integer
    <VBFixedString(7)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=7)>
    Public NULL3 As String
    Public ArchivoMonedaBase As Byte
    Public NuevaAmort As Byte
    Public NUM_DIARIO As Byte
    Public DIARIO_COLOR As Byte
    ''' <summary>
    ''' VERSION is stored as a 4-byte Single number, not as text, so it can hold a fractional value
    ''' directly.
    ''' </summary>
    Public VERSION As Single
    <VBFixedString(2)>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)>
    Public Apertura As String
End Structure
