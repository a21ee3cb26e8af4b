' Checks and lookups used when preparing issued-invoice records. The Comprueba functions return
' True when they find a problem, and report it through ByRef parameters by setting EstadoF to 3
' and filling InfoErrorD with a message. Lookups open NSFileControl4.NSFile tables, filter them,
' read fields with KField and close them in Finally, so a failed read leaves the defaults already
' set. They rely on shared class state: Empresa, DatosDir, GlobalDataDir, CuentasSoportado,
' CuentasRepercutido, EsIVA and the prior-year company settings. The remaining members map invoice
' type codes to numbers, sanitise text, reset per-invoice variables and store details in
' ELLIBROEMITIDAS.
Partial Public Class CNSII




    ''' <summary>
    ''' Returns True only when the date is rejected, with EstadoF = 3 and a message in InfoErrorD; a
    ''' valid date returns False and leaves both ByRef values as they were.
    ''' </summary>
    Public Function CompruebaFechaEmitidas(ByVal FechaExpedicionFacturaEmisor As String,
                                           ByRef EstadoF As Long,
                                           ByRef InfoErrorD As String) As Boolean
        CompruebaFechaEmitidas = False
        If IsDate(FechaExpedicionFacturaEmisor) Then
            ' The comparison is with Now including its time, so a date-only string for today is
            ' midnight and is not later than Now; only tomorrow or later fails here.
            If CDate(FechaExpedicionFacturaEmisor) > Now() Then
                EstadoF = 3
                CompruebaFechaEmitidas = True
                InfoErrorD = "ERROR GRAVE: REGISTRO CON FECHA EMISIÓN SUPERIOR A LA FECHA ACTUAL, HACIENDA DENEGARÁ LA FACTURA."
            ElseIf CDate(FechaExpedicionFacturaEmisor) < DateAdd(DateInterval.Year, -20, Now()) Then
                EstadoF = 3
                CompruebaFechaEmitidas = True
                InfoErrorD = "ERROR GRAVE: REGISTRO CON FECHA EMISIÓN ANTERIOR A 20 AÑOS A DÍA DE HOY, HACIENDA DENEGARÁ LA FACTURA."
            End If
        Else
            ' Text that IsDate cannot parse as a date ends up here and is treated as a fatal
            ' error.
            EstadoF = 3
            CompruebaFechaEmitidas = True
            InfoErrorD = "ERROR GRAVE: FECHA DE EMISIÓN NO VÁLIDA, DEBE CORREGIR EN LA CONTABILIDAD, HACIENDA DENEGARÁ LA FACTURA."
        End If
    End Function

    ''' <summary>
    ''' Returns True when an IVA01 line for this client, NIF and entry belongs to one of the books
    ''' in Libro and the client code starts with one of the configured accounts; any exception
    ''' leaves the result False.
    ''' </summary>
    Public Function CompruebaSRTC(ByVal Elcliente As String, ByVal elnif As String, ByVal elasiento As String, ByVal Libro As String) As Boolean
        Dim n3 As NSFileControl4.NSFile
        n3 = New NSFileControl4.NSFile("", "", False)
        CompruebaSRTC = False

        Dim arrayCuentas() As String
        Dim Cadena As String
        Dim indice As Long
        Cadena = ""
        'Cadena para buscar cuentas en el IVA se se supera sera SRTC=True
        If Libro = "S" Or Libro = "T" Or Libro = "G" Or Libro = "L" Then
            Cadena = CuentasSoportado
        Else
            Cadena = CuentasRepercutido
        End If

        indice = 0
        Try
            AlriRia.MainMenu.SharedSubs.OpenTable(n3, Empresa, "IVA01", DatosDir)
            ' The filter is built by concatenating the trimmed values into the NSFile filter
            ' syntax, so all three fields must match.
            n3.Filter("CLIENTE/PROVEEDOR =" & Trim(Elcliente) & " and n.i.f. =" & Trim(elnif) & " and ASIENTO (DOC) CONTABLE =" & Trim(elasiento))
            n3.MoveFirst()
            While Not (n3.Eof)
                ' InStr is nonzero when field 10 of the record appears inside Libro, so a Libro
                ' such as "ST" accepts records from either book.
                If InStr(1, Libro, n3.KField(10, 0)) Then
                    arrayCuentas = Split(Cadena, ",")
                    For indice = 0 To UBound(arrayCuentas)
                        ' Each account is compared numerically with a prefix of the client code of
                        ' the same length, e.g. account "477" and client "4770001" give Mid =
                        ' "477" and Val 477 = 477, which is a match.
                        If Val(arrayCuentas(indice)) = Val(Mid(Trim(Elcliente), 1, Len(Trim(arrayCuentas(indice))))) Then
                            CompruebaSRTC = True
                            ' Exit While leaves both the inner For and the record loop at the
                            ' first match, and Finally still closes the table.
                            Exit While
                        End If
                    Next indice
                End If
                n3.MoveNext()
            End While
        Catch ex As Exception
        Finally
            n3.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Scans both invoice numbers one character at a time; the function stays False unless a listed
    ''' character is found.
    ''' </summary>
    Public Function CompruebaIlegalesFacturaEmitida(ByVal NumSerieFacturaEmisor As String,
                                                    ByVal NumSerieFacturaEmisorResumenFin As String,
                                                    ByRef EstadoF As Long,
                                                    ByRef InfoErrorD As String) As Boolean
        Dim i1 As Long
        Dim Li1Info As String

        For i1 = 1 To Len(NumSerieFacturaEmisor)
            Li1Info = Mid(NumSerieFacturaEmisor, i1, 1)
            Select Case True
                ' Characters in this allowed set hit an empty Case, so they pass; a character
                ' found in neither list is not flagged either.
                Case InStr(" abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/-?:().,'", Li1Info) > 0
                ' No Exit For follows, so scanning continues, and a later hit in the second loop
                ' overwrites InfoErrorD with the summary-end message.
                Case InStr("áéíóúüÁÉÍÓÚÜÑñ€@+_&¬#~|\%¿¡[]{}¨´*", Li1Info) > 0
                    EstadoF = 3
                    CompruebaIlegalesFacturaEmitida = True
                    InfoErrorD = "ERROR GRAVE: NÚMERO DE FACTURA CON CARÁCTERES NO VÁLIDOS, DEBE CORREGIR EN LA CONTABILIDAD, HACIENDA DENEGARÁ LA FACTURA."
            End Select
        Next i1

        For i1 = 1 To Len(NumSerieFacturaEmisorResumenFin)
            Li1Info = Mid(NumSerieFacturaEmisorResumenFin, i1, 1)
            Select Case True
                Case InStr(" abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/-?:().,'", Li1Info) > 0
                Case InStr("áéíóúüÁÉÍÓÚÜÑñ€@+_&¬#~|\%¿¡[]{}¨´*", Li1Info) > 0
                    EstadoF = 3
                    CompruebaIlegalesFacturaEmitida = True
                    InfoErrorD = "ERROR GRAVE: NÚMERO DE FACTURA RESUMEN FIN CON CARÁCTERES NO VÁLIDOS, DEBE CORREGIR EN LA CONTABILIDAD, HACIENDA DENEGARÁ LA FACTURA."
            End Select
        Next i1


    End Function

    ''' <summary>
    ''' Same character scan for an identifier, with a narrower allowed set: only letters, digits,
    ''' space and hyphen.
    ''' </summary>
    Public Function CompruebaIlegalesNIFEmitida(ByVal LiInfo As String,
                                                ByRef EstadoF As Long,
                                                ByRef InfoErrorD As String) As Boolean

        Dim Li1Info As String
        Dim i1 As Long

        For i1 = 1 To Len(LiInfo)
            Li1Info = Mid(LiInfo, i1, 1)
            Select Case True
                Case InStr(" abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-", Li1Info) > 0
                    ' Resetting to False on each allowed character has no effect after a rejection
                    ' because Exit For stops the loop at the first listed bad character.
                    CompruebaIlegalesNIFEmitida = False
                Case InStr("áéíóúüÁÉÍÓÚÜÑñ€@+_/?:().,'+*!·#$~%&¬=º\ª", Li1Info) > 0
                    EstadoF = 3
                    CompruebaIlegalesNIFEmitida = True
                    InfoErrorD = "ERROR GRAVE: NÚMERO DE FACTURA CON CARÁCTERES NO VÁLIDOS, DEBE CORREGIR EN LA CONTABILIDAD, HACIENDA DENEGARÁ LA FACTURA."
                    Exit For
            End Select
        Next i1
    End Function

    ''' <summary>
    ''' Fills in name, country, ID type and cash-criterion flag for a counterpart NIF, then infers
    ''' the country and ID type when nothing usable was found. All outputs are reset first, so an
    ''' empty NIF returns blanks and False.
    ''' </summary>
    Public Sub DatosGlobalesContraparte(ByVal Nif As String,
                                        ByRef Nombrecliente As String,
                                        ByRef Pais As String,
                                        ByRef TiopoID As String,
                                        ByRef TieneCriterioCaja As Boolean,
                                        ByRef SeLeAsignaID As Boolean)
        Dim BaseGlobalNSD As NSFileControl4.NSFile
        Dim DatosEmpresaNSD As NSFileControl4.NSFile
        Dim mierror As System.Exception
        Nombrecliente = ""
        Pais = ""
        TiopoID = ""
        TieneCriterioCaja = False
        SeLeAsignaID = False
        If Nif <> "" Then
            ' When GlobalDataDir is set, the shared DATGL00.NSD file is used; otherwise the
            ' company's own DATOS table is used, with different field positions.
            If GlobalDataDir <> "" Then
                BaseGlobalNSD = New NSFileControl4.NSFile("", "", False)

                Try
                    BaseGlobalNSD.OpenFile(GlobalDataDir & "DATGL00.NSD", Tabledir)
                    'ESTA LINEA ES CLAVE, DEBE ESTAR SIEMPREDATGLO EMPRE CLIENTE/PROVEEDOR (NO BORRAR)
                    BaseGlobalNSD.Filter("NIF" & "=" & Trim(Nif))
                    BaseGlobalNSD.MoveFirst()
                    If Not BaseGlobalNSD.RecordCount = 0 Then
                        ' Fields 2 and 27 are joined with a space unless they are identical, so
                        ' the same text is not written twice.
                        If Trim(BaseGlobalNSD.KField(2, 0)) = Trim(BaseGlobalNSD.KField(27, 0)) Then
                            Nombrecliente = Trim(BaseGlobalNSD.KField(27, 0))
                        Else
                            Nombrecliente = Trim(BaseGlobalNSD.KField(2, 0)) & " " & Trim(BaseGlobalNSD.KField(27, 0))
                        End If

                        ' Only the first two characters of field 15 are kept and uppercased as the
                        ' country code.
                        Pais = UCase(Trim(Left(BaseGlobalNSD.KField(15, 0), 2)))

                        ' A value of 1 in field 26 sets the cash-criterion flag, and any other
                        ' value clears it.
                        If Val(BaseGlobalNSD.KField(26, 0)) = 1 Then
                            TieneCriterioCaja = True
                        Else
                            TieneCriterioCaja = False
                        End If
                        TiopoID = BaseGlobalNSD.KField(77, 0)
                    End If
                Catch mierror
                Finally
                    BaseGlobalNSD.CloseDB()
                End Try
            Else
                DatosEmpresaNSD = New NSFileControl4.NSFile("", "", False)
                Try
                    'conexiones nuevas globales nsd
                    AlriRia.MainMenu.SharedSubs.OpenTable(DatosEmpresaNSD, Empresa, "DATOS", DatosDir)
                    'ESTA LINEA ES CLAVE, DEBE ESTAR SIEMPREDATGLO EMPRE CLIENTE/PROVEEDOR (NO BORRAR)
                    DatosEmpresaNSD.Filter("N.I.F. =" & Trim(Nif))
                    DatosEmpresaNSD.MoveFirst()
                    If Not DatosEmpresaNSD.RecordCount = 0 Then
                        Nombrecliente = Trim(DatosEmpresaNSD.KField(2, 0))
                        Pais = UCase(Trim(DatosEmpresaNSD.KField(15, 0)))
                        If Val(DatosEmpresaNSD.KField(26, 0)) = 1 Then
                            TieneCriterioCaja = True
                        Else
                            TieneCriterioCaja = False
                        End If
                        TiopoID = Trim(DatosEmpresaNSD.KField(27, 0))
                    End If
                Catch ex As Exception
                Finally
                    DatosEmpresaNSD.CloseDB()
                End Try
            End If
        End If

        If Trim(Nif) <> "" Then
            ' Inference runs only when m_ComprobarNif rejects the NIF and no country or type came
            ' from the tables; the case of the second character decides the result.
            If Not m_ComprobarNif(Nif) And Pais = "" And TiopoID = "" Then
                ' Uppercase second letter, e.g. "FR123": Pais becomes "FR" and TiopoID "02"
                ' without setting SeLeAsignaID.
                If Asc(Mid(Nif, 2, 1)) >= 65 And Asc(Mid(Nif, 2, 1)) <= 90 Then
                    Pais = Mid(Nif, 1, 2)
                    TiopoID = "02"
                Else
                    ' Lowercase second letter gives type "04", and any other character gives type
                    ' "06" with a blank country; both cases set SeLeAsignaID.
                    If Asc(Mid(Nif, 2, 1)) >= 97 And Asc(Mid(Nif, 2, 1)) <= 122 Then
                        Pais = Mid(Nif, 1, 2)
                        TiopoID = "04"
                        SeLeAsignaID = True
                    Else
                        Pais = ""
                        TiopoID = "06"
                        SeLeAsignaID = True
                    End If
                End If
            Else
                ' A blank country, the numeric values 34 or 1, or a one-character value are
                ' normalised to "ES", and type "00" then becomes "02".
                If Trim(Pais) = "" Or Val(Pais) = 34 Or Val(Pais) = 1 Or Len(Pais) = 1 Then
                    Pais = "ES"
                    If TiopoID = "00" Then
                        TiopoID = "02"
                    End If
                End If
            End If
        End If

        ' For any non-Spanish country, a type of "00" or blank becomes "06" and is marked as
        ' assigned.
        If Trim(Pais) <> "" And Trim(Pais) <> "ES" Then
            If TiopoID = "00" Then
                TiopoID = "06"
                SeLeAsignaID = True
            End If
            If Trim(TiopoID) = "" Then
                TiopoID = "06"
                SeLeAsignaID = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the type code to 1 to 9 when EsIVA is set and to 31 to 39 otherwise, e.g. "R1" gives 3
    ''' or 33; an unlisted code returns the Long default of 0. TipoFactura is not changed despite
    ''' being ByRef.
    ''' </summary>
    Public Function GenerarEmitidasXML02TipoFactura(ByRef TipoFactura As String) As Long
        If EsIVA Then
            Select Case TipoFactura
                Case Is = "F1"
                    GenerarEmitidasXML02TipoFactura = 1
                Case Is = "F2"
                    GenerarEmitidasXML02TipoFactura = 2
                Case Is = "R1"
                    GenerarEmitidasXML02TipoFactura = 3
                Case Is = "R2"
                    GenerarEmitidasXML02TipoFactura = 4
                Case Is = "R3"
                    GenerarEmitidasXML02TipoFactura = 5
                Case Is = "R4"
                    GenerarEmitidasXML02TipoFactura = 6
                Case Is = "R5"
                    GenerarEmitidasXML02TipoFactura = 7
                Case Is = "F3"
                    GenerarEmitidasXML02TipoFactura = 8
                Case Is = "F4"
                    GenerarEmitidasXML02TipoFactura = 9
            End Select
        Else
            Select Case TipoFactura
                Case Is = "F1"
                    GenerarEmitidasXML02TipoFactura = 31
                Case Is = "F2"
                    GenerarEmitidasXML02TipoFactura = 32
                Case Is = "R1"
                    GenerarEmitidasXML02TipoFactura = 33
                Case Is = "R2"
                    GenerarEmitidasXML02TipoFactura = 34
                Case Is = "R3"
                    GenerarEmitidasXML02TipoFactura = 35
                Case Is = "R4"
                    GenerarEmitidasXML02TipoFactura = 36
                Case Is = "R5"
                    GenerarEmitidasXML02TipoFactura = 37
                Case Is = "F3"
                    GenerarEmitidasXML02TipoFactura = 38
                Case Is = "F4"
                    GenerarEmitidasXML02TipoFactura = 39
            End Select
        End If
    End Function

    ''' <summary>
    ''' Resets every per-invoice working variable to an empty string, zero or False, so values from
    ''' the previous invoice are not carried into the next one.
    ''' </summary>
    Public Sub LimpiarValores(ByRef CLAVEOPERACION1 As String,
                                    ByRef CLAVEOPERACION2 As String,
                                    ByRef ESCLIENTEDECONTADO As Boolean,
                                    ByRef TipoFactura As String,
                                    ByRef CREOT0 As String,
                                    ByRef CREOT1 As String,
                                    ByRef CREOT2 As String,
                                    ByRef CREOT0F As String,
                                    ByRef CREOT1F As String,
                                    ByRef CREOT2F As String,
                                    ByRef BaseTotalFlex As Double,
                                    ByRef IMPORTETOTAL As Double,
                                    ByRef CuotaDeducible As Double,
                                    ByRef BaseTotal As Double,
                                    ByRef CuotaRecargo As Double,
                                    ByRef NOMBRECONTRAPARTE As String,
                                    ByRef TIPOIDCONTRAPARTE As String,
                                    ByRef PAISCONTRAPARTE As String,
                                    ByRef InfoRectificada As String,
                                    ByRef InfoErrorBase As String,
                                    ByRef InfoErrorDet As String,
                                    ByRef EstadoFra As Long,
                                    ByRef CONTRAPARTECRITERIOCAJA As Boolean,
                                    ByRef IDAsignadaInferida As Boolean)
        CLAVEOPERACION1 = ""
        CLAVEOPERACION2 = ""
        ESCLIENTEDECONTADO = False
        TipoFactura = ""
        CREOT0 = ""
        CREOT1 = ""
        CREOT2 = ""
        CREOT0F = ""
        CREOT1F = ""
        CREOT2F = ""

        BaseTotalFlex = 0
        IMPORTETOTAL = 0
        CuotaDeducible = 0
        BaseTotal = 0
        CuotaRecargo = 0

        NOMBRECONTRAPARTE = ""
        TIPOIDCONTRAPARTE = ""
        PAISCONTRAPARTE = ""
        InfoRectificada = ""
        InfoErrorBase = ""
        InfoErrorDet = ""
        EstadoFra = 0
        CONTRAPARTECRITERIOCAJA = False
        IDAsignadaInferida = False
    End Sub

    ''' <summary>
    ''' Sanitises text for output. Allowed characters are kept, a few symbols are replaced, accented
    ''' letters lose their accents and anything else becomes a space, then the result is trimmed.
    ''' For example "Peña &amp; Cía_2" becomes "Pena + Cia-2".
    ''' </summary>
    Private Function FS(ByVal txt As String) As String
        Dim i As Long
        Dim aux As String
        Dim sb As New System.Text.StringBuilder()
        Dim pos As Long
        For i = 1 To Len(txt)
            aux = Mid(txt, i, 1)
            Select Case True
                Case InStr(" abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/-?:().,'+", aux) > 0
                    sb.Append(aux)
                Case aux = "€"
                    sb.Append("E")
                Case aux = "@"
                    sb.Append("(at)")
                Case aux = "&"
                    sb.Append("+")
                Case aux = "_"
                    sb.Append("-")
                Case Else
                    ' The two strings line up position by position, e.g. "ñ" is at position 14 and
                    ' maps to "n" at position 14 of the plain string.
                    pos = InStr("áéíóúüÁÉÍÓÚÜÑñ", aux)
                    If pos > 0 Then
                        sb.Append(Mid("aeiouuAEIOUUNn", pos, 1))
                    Else
                        sb.Append(" ")
                    End If
            End Select
        Next i
        FS = Trim(sb.ToString)
    End Function

    ''' <summary>
    ''' Finds an invoice in IVA01 and returns its field 11. When BuscarBaseCuota is set, it returns
    ''' fields 11, 6, 17 and 18 joined with "|". It returns "" for a blank invoice number, when no
    ''' record is found or when an exception occurs.
    ''' </summary>
    Public Function Saber_Fecha_Factura(ByVal clienteprov As String, ByVal Nifcliente As String, ByVal Nfactura As String, ByVal BuscarBaseCuota As Boolean, Optional ByVal porcentaje As String = "") As String
        Dim n3, n3Pasado As NSFileControl4.NSFile
        Dim Cadena As String

        Saber_Fecha_Factura = ""
        n3 = New NSFileControl4.NSFile("", "", False)
        n3Pasado = New NSFileControl4.NSFile("", "", False)

        If Trim(Nfactura) = "" Then
            Saber_Fecha_Factura = ""
            Exit Function
        End If
        Try
            AlriRia.MainMenu.SharedSubs.OpenTable(n3, Empresa, "IVA01", DatosDir)
            n3.MoveFirst()
            If Trim(Nifcliente) = "" Then
                ' Invoice numbers longer than 16 characters are matched on the FACTURA EXTEND
                ' field and shorter ones on FACTURA No.; the NIF is added to the filter only when
                ' one is given.
                If Len(Nfactura) > 16 Then
                    Cadena = "CLIENTE/PROVEEDOR = " & Trim(clienteprov) & " and FACTURA EXTEND =" & Nfactura
                Else
                    Cadena = "CLIENTE/PROVEEDOR = " & Trim(clienteprov) & " and FACTURA No. =" & Nfactura
                End If
            Else
                If Len(Nfactura) > 16 Then
                    Cadena = "CLIENTE/PROVEEDOR = " & Trim(clienteprov) & " and n.i.f. =" & Trim(Nifcliente) & " and FACTURA EXTEND =" & Nfactura
                Else
                    Cadena = "CLIENTE/PROVEEDOR = " & Trim(clienteprov) & " and n.i.f. =" & Trim(Nifcliente) & " and FACTURA No. =" & Nfactura
                End If
            End If

            n3.Filter(Cadena)
            n3.MoveFirst()

            ' With no match in the current company, the prior-year company is searched, but only
            ' when all three prior-year settings are filled in.
            If n3.RecordCount = 0 Then
                'Comprobar si la empresa anterior tiene el dato y si era la del año actual
                If Trim(EmpresaAñoAnterior) <> "" And CarpetaEmpresaAñoAnterior <> "" And ComunEmpresaAñoAnterior <> "" Then
                    AlriRia.MainMenu.SharedSubs.OpenTable(n3Pasado, EmpresaAñoAnterior, "IVA01", CarpetaEmpresaAñoAnterior)
                    n3Pasado.MoveFirst()
                    If Trim(Nifcliente) = "" Then
                        ' This filter always uses FACTURA No., whatever the length of the invoice
                        ' number.
                        Cadena = "CLIENTE/PROVEEDOR = " & Trim(clienteprov) & " and FACTURA No. =" & Nfactura
                    Else
                        Cadena = "CLIENTE/PROVEEDOR = " & Trim(clienteprov) & " and n.i.f. =" & Trim(Nifcliente) & " and FACTURA No. =" & Nfactura
                    End If
                    n3Pasado.Filter(Cadena)
                    n3Pasado.MoveFirst()
                    If n3Pasado.RecordCount = 0 Then
                        Saber_Fecha_Factura = ""
                    Else
                        If n3Pasado.RecordCount > 1 Then
                            If BuscarBaseCuota Then
                                ' With several records, each one whose field 13 equals porcentaje
                                ' overwrites the result, so the last match wins; if none match,
                                ' the result stays "".
                                Do While Not (n3Pasado.Eof)
                                    If porcentaje = n3Pasado.KField(13, 0) Then
                                        Saber_Fecha_Factura = n3Pasado.KField(11, 0) & "|" & n3Pasado.KField(6, 0) & "|" & n3Pasado.KField(17, 0) & "|" & n3Pasado.KField(18, 0)
                                    End If
                                    n3Pasado.MoveNext()
                                Loop
                            Else
                                'Si aqui entra estamos buscando la fecha y no esta el registro de este año
                                Saber_Fecha_Factura = n3Pasado.KField(11, 0)  'lo ponemos asi para que salga bien en la cabecera
                            End If
                        Else
                            If n3Pasado.RecordCount = 1 Then
                                If BuscarBaseCuota Then
                                    Saber_Fecha_Factura = n3Pasado.KField(11, 0) & "|" & n3Pasado.KField(6, 0) & "|" & n3Pasado.KField(17, 0) & "|" & n3Pasado.KField(18, 0)
                                Else
                                    Saber_Fecha_Factura = n3Pasado.KField(11, 0)  'lo ponemos asi para que salga bien en la cabecera
                                End If
                            Else
                                Saber_Fecha_Factura = ""
                            End If
                        End If
                    End If
                    n3Pasado.CloseDB()
                End If
            Else
                ' The current-year table follows the same rules: last matching percentage, or the
                ' first record's field 11.
                If n3.RecordCount > 1 Then
                    If BuscarBaseCuota Then
                        Do While Not (n3.Eof)
                            If porcentaje = n3.KField(13, 0) Then
                                Saber_Fecha_Factura = n3.KField(11, 0) & "|" & n3.KField(6, 0) & "|" & n3.KField(17, 0) & "|" & n3.KField(18, 0)
                            End If
                            n3.MoveNext()
                        Loop
                    Else
                        Saber_Fecha_Factura = n3.KField(11, 0)
                    End If
                Else
                    If n3.RecordCount = 1 Then
                        If BuscarBaseCuota Then
                            Saber_Fecha_Factura = n3.KField(11, 0) & "|" & n3.KField(6, 0) & "|" & n3.KField(17, 0) & "|" & n3.KField(18, 0)
                        Else
                            Saber_Fecha_Factura = n3.KField(11, 0)
                        End If
                    Else
                        Saber_Fecha_Factura = ""
                    End If
                End If
            End If
        Catch ex As System.Exception
        Finally
            ' Both tables are closed here whatever path was taken, including after an exception,
            ' which is swallowed.
            n3.CloseDB()
            n3Pasado.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Adds an issued-invoice detail to ELLIBROEMITIDAS under the key Index.
    ''' </summary>
    Public Sub COLEMADDEMITIDA(ByVal Detalle As CNSII.COLEMITIDAS, ByVal Index As String)
        ELLIBROEMITIDAS.Add(Detalle, Index)
    End Sub




End Class
