Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Text
Imports System.Data.Odbc
Imports System.IO
Imports System.Web.Script.Services
Imports NSFileControl4

Module WsCartera
    ''' <summary>
    ''' Builds a SEPA direct-debit file from the EFECT records whose bookmarks are listed,
    ''' comma-separated, in the first "|" field of Parametros; the second field is the charge date
    ''' and the eighth is passed on to AñadeLinea. Fewer than eight fields throws here, before the
    ''' Try, so the caller gets the exception rather than an empty string. The result is the XML
    ''' encoded by ConvertStringBytehexadecimal, a list of rejected bills, a message starting with
    ''' "_", or "" if anything fails.
    ''' </summary>
    Public Function DOQ19XMLSEPA(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String) As String
        Dim words() As String = Split(Parametros, "|")
        Dim Mod1 As String = words(2)
        Dim FechaFact As String = words(1)
        ' An empty date becomes today's date in the current culture's short format, which
        ' AñadeLinea later reads back with Date.Parse as the charge date.
        If FechaFact.Trim = "" Then FechaFact = Now.ToShortDateString
        Dim Seriecartera As String = words(7)
        ' These defaults are passed to AñadeLinea unchanged; Toperacion 9 matches neither 0 nor 1
        ' there, so every detail line gets the recurrent sequence type.
        Dim Dcliente As String = "0001"
        Dim Hcliente As String = "9999"
        Dim Nfactura As String = ""
        Dim Toperacion As Integer = 9
        Dim ToperacionXML As String
        Dim Descarch As String = words(0)
        'Lo usamos para grabar el contador de ficheros
        Dim Esmultiple As Boolean = True
        ' Ordenante collects the issuer block and, through AñadeLinea, one detail per accepted
        ' bill; SEPAfichero supplies the BIC and IBAN helpers for the company's own account.
        Dim Ordenante As New Sepa.SepaPagos
        Dim SEPAfichero As New Sepa.SepaUtil
        ' sb receives one tab-separated line for each bill that AñadeLinea leaves out.
        Dim sb As New StringBuilder

        Dim sbfich As New StringBuilder

        Dim sblib As New StringBuilder

        Dim sberr As New StringBuilder

        Dim IbanPropio As String = ""

        Dim BICGestor As String = ""
        Dim IdAcreedor As String = ""


        Dim NIFAcreedor As String = ""
        Dim IBAN As String = ""

        Dim NombreEmpresa As String = ""


        Dim sbxml As String = ""

        ' The four tables are opened inside the Try and closed in the Finally, whichever way the
        ' function ends.
        Dim nsdatosPROPIOS As New NSFileControl4.NSFile("", "", False)
        Dim nsdatosCL As New NSFileControl4.NSFile("", "", False)
        Dim nsdatosGL As New NSFileControl4.NSFile("", "", False)

        Dim nsDATOSBANCARIOS As New NSFileControl4.NSFile("", "", False)
        Dim Errores_Contenidos As String = "" ' Nos sirve para devolver en ots caso de que el resultado de la consulta sea vacio
        Dim strContador As String

        Try


            ' The company's PLANC table is read by account and EFECT by bookmark; both are handed
            ' to AñadeLinea.
            AlriRia.MainMenu.SharedSubs.OpenTable(nsdatosPROPIOS, Datosdir + EmpresaCn, "PLANC", Datosdir)
            AlriRia.MainMenu.SharedSubs.OpenTable(nsdatosCL, Datosdir & EmpresaCn, "EFECT", Datosdir)

            'abrimos las bases de datos generales

            nsdatosGL.OpenFile(Globaldatadir + "DATGL00.NSD", System.Reflection.Assembly.GetExecutingAssembly)
            ' DATCC00 is the global bank-account table shared by all companies, keyed by NIF. The
            ' company's own account and every customer's account are looked up in it.
            nsDATOSBANCARIOS.OpenFile(Globaldatadir + "DATCC00.NSD", System.Reflection.Assembly.GetExecutingAssembly)

            ' The company NIF read from the configuration totals is the key used to find the
            ' company's own bank records.
            NIFAcreedor = Main1.GetTotal("NIF", Datosdir, EmpresaCn)
            NombreEmpresa = Main1.GetTotal("NOMBREFISCAL", Datosdir, EmpresaCn)
            ' With no fiscal name configured, the company code is used, so the issuer name and
            ' initials are never empty.
            If NombreEmpresa.Trim = "" Then NombreEmpresa = EmpresaCn

            ToperacionXML = CStr(Toperacion)
            With nsDATOSBANCARIOS

                ' Only the first record with field 5 equal to "1" is taken: field 2 gives the
                ' account and field 10 the creditor identifier. If no record matches, both stay
                ' empty and the IBAN and BIC built below come from an empty account.
                .Filter("NIF =" & NIFAcreedor.Trim)
                .MoveFirst()
                While Not .Eof
                    If .KField(5) = "1" Then
                        IbanPropio = .KField(2).Trim
                        IdAcreedor = .KField(10).Trim

                        ' A full Spanish IBAN of 24 characters keeps only its rightmost 20, the
                        ' domestic account, because CCCtoIBAN rebuilds the country code and check
                        ' digits from it below.
                        If IbanPropio.Length > 20 Then IbanPropio = Microsoft.VisualBasic.Right(IbanPropio, 20)

                        Exit While
                    Else
                        .MoveNext(True)

                    End If
                End While
            End With

            BICGestor = SEPAfichero.CodigoBic_SWIFT(Trim(IbanPropio))
            With Ordenante.Emisor


                ' The initials are the first three characters of the upper-cased name, for example
                ' "Talleres Norte" gives "TAL"; a shorter name yields fewer characters.
                .Siglas = Microsoft.VisualBasic.Mid(NombreEmpresa.ToUpper.Trim, 1, 3)
                .NIF_delQueIniciaTransaccion = NIFAcreedor.Trim
                .Nombre_delQueIniciaTransaccion = NombreEmpresa.Trim


                ' The issuer's NIF slot carries the creditor identifier from the bank record,
                ' while the company NIF goes to the initiating-party fields above.
                .NIF = IdAcreedor
                .Nombre = NombreEmpresa.Trim


                IBAN = ""

                ' The stored 20-digit account is turned back into a full IBAN with the "ES"
                ' country code.
                IBAN = SEPAfichero.CCCtoIBAN(IbanPropio, "ES")

                .IBAN = IBAN


                .Bic = BICGestor
                .InstrumentoLocal = Sepa.LclInstrm.CORE

                ' The stored counter is read, incremented and padded to six digits, so "000041"
                ' becomes "000042". An empty counter file reads as 0, so the first document gets
                ' 000001.
                strContador = Format(CInt(Getcontador2("CONTADORPP", Datosdir, EmpresaCn, Globaldatadir)) + 1, "000000")

                ' The new value is saved before the file is built, so a later failure or a run
                ' with no valid bills still uses up that number.
                Setcontador2("CONTADORPP|" & strContador, Datosdir, EmpresaCn, Globaldatadir)

                Ordenante.Opcional.ContadorDocumento = CInt(strContador)

            End With

            ' FechaFact is passed twice, as the invoice date and as the charge date. AñadeLinea
            ' adds the accepted bills to Ordenante and appends the rejected ones to sb; its own
            ' return value is not used here.
            AñadeLinea(Ordenante, sb, nsdatosPROPIOS, nsdatosCL, nsDATOSBANCARIOS, FechaFact, Seriecartera, Dcliente, Hcliente, Nfactura, Toperacion, FechaFact, Esmultiple, Descarch)
            sbxml = Ordenante.ToXML()
            ' With no detail lines, the rejection list is returned if there is one, otherwise a
            ' message whose leading "_" sets it apart from encoded XML. When XML was produced, any
            ' rejections gathered in sb are not returned.
            If Trim(sbxml) = "" Then
                If sb.ToString <> "" Then
                    DOQ19XMLSEPA = sb.ToString
                    Exit Function
                Else

                    DOQ19XMLSEPA = "_No existen datos para incorporar al fichero SEPA. Revise la Fecha de los documentos a emitir"
                    Exit Function
                End If
            End If

            ' The XML goes back as Base64 of its UTF-16 bytes, and StringFromHexadecimal reverses
            ' this.
            sbxml = ConvertStringBytehexadecimal(sbxml)
            DOQ19XMLSEPA = sbxml
        Catch ex As Exception
            ' Any failure, including the exception AñadeLinea rethrows, returns an empty string
            ' with no details.
            DOQ19XMLSEPA = ""
        Finally
            nsdatosPROPIOS.CloseDB()
            nsdatosCL.CloseDB()
            nsdatosGL.CloseDB()
            nsDATOSBANCARIOS.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Walks the comma-separated EFECT bookmarks in DescArchivo. For each bill with a reference and
    ''' a non-zero amount, it looks up the customer's NIF in PLANC and the customer's active account
    ''' in DATCC00, then adds one Sepa.Detalles to DDsepa. Bills without a usable IBAN or BIC are
    ''' reported in sbmal instead. It returns the rejection text of the last bill processed.
    ''' </summary>
    Private Function AñadeLinea(ByVal DDsepa As Sepa.SepaPagos,
                                sbmal As System.Text.StringBuilder,
                                Ns0 As NSFile, Ns As NSFile, Nsl As NSFile,
                               ByRef FechaFact As String,
                               ByRef ArchivoBanco As String, Optional ByVal Dcliente As String = "0001",
                                         Optional ByVal Hcliente As String = "9999", Optional ByVal Nfactura As String = "", Optional ByVal Toperacion As Integer = 9, Optional ByVal fechaCargo As String = "", Optional ByVal Esmultiple As Boolean = True, Optional ByVal DescArchivo As String = "") As String

        Dim Impexito As String = ""
        Dim ArrayEfectos(2) As String
        Dim Indice As Integer
        Dim FechaCargoInicial As String = fechaCargo
        Dim Clientes As String()
        Dim CuentaEfecto As String = ""
        Dim CuentaBancaria As String = ""
        Dim FechaMandato As String = ""
        Dim IBANcliente As String = ""
        Dim OpcionDom As String = ""
        Dim CuentPrivadoPropio As String = ""

        'Creamos la nueva linea
        Dim objDetalle As New Sepa.Detalles



        Dim sbBIC As String = ""
        Dim sbIBAN As String = ""

        Dim IDMandato As String = ""


        Dim strIBAN As String = ""
        Dim strCC As String = ""
        Dim Efx As NSFile


        Dim fechax As String = ""

        Dim fechaMand As Date
        Dim SepaOPP As New Sepa.SepaUtil
        Dim Strabono As String = ""

        Try

            ' An empty DescArchivo gives one empty entry, which is skipped, so no details are
            ' added.
            Clientes = Split(DescArchivo, ",")
            For Indice = 0 To Clientes.Length - 1
                If Trim(Clientes(Indice)) <> "" Then

                    ' Positioning EFECT by bookmark makes every KField read below refer to that
                    ' bill.
                    Ns.BookMark = Clientes(Indice)
                    Nfactura = ""
                    ' Reference, charge date and rejection text are reset so that nothing carries
                    ' over from the previous bill.
                    fechaCargo = FechaCargoInicial
                    Impexito = ""

                    ' The bill reference is field 4; if that is blank, it is field 2 followed by
                    ' field 1. A bill where all three are blank is skipped silently.
                    If Nfactura = "" Then Nfactura = Trim(Ns.KField(4))
                    If Trim(Nfactura) = "" Then Nfactura = Trim(Ns.KField(2)) & Trim(Ns.KField(1))
                    'Solo emitimos la que tienen un contador

                    If Trim(Nfactura) <> "" Then


                        ' Bills with a zero amount in field 6 are skipped and are not reported in
                        ' sbmal.
                        If Ns.KField(6) <> 0 Then

                            ' The bill's account (field 2) is looked up in PLANC, whose field 14
                            ' holds the customer NIF used to find the bank record.
                            Ns0.Filter("CUENTA = " & Trim(Ns.KField(2)))
                            Ns0.MoveFirst()
                            'CONTROLAMOS LOS CLIENTES QUE NO TIENEN CUENTA CORRIENTE
                            ' Esta Parte debe eejecutarse para todas las operaciones
                            Dim CDcliente As String

                            Dim CNifCliente As String = ""
                            CDcliente = Trim(Ns0.KField(14))

                            ' Only the customer's active account counts. The first match gives the
                            ' account (field 2), and fields 6, 8 and 9 feed the mandate below.
                            Nsl.Filter("nif =" & Trim(CDcliente) & " and activa = 1")
                            Nsl.MoveFirst()

                            IBANcliente = Nsl.KField(2).Trim
                            OpcionDom = Nsl.KField(9).Trim()

                            'Marca para saber si generamos boleto o MB

                            CuentPrivadoPropio = Nsl.KField(8).Trim

                            ' An empty account and an account shorter than 20 characters get
                            ' different rejection messages, further down.
                            If Trim(IBANcliente) <> "" Then
                                If IBANcliente.Length >= 20 Then
                                    strIBAN = ""
                                    strCC = ""


                                    ' A Spanish IBAN is cut to its 20-digit account; a foreign one stays whole.
                                    If IBANcliente.Length > 20 AndAlso IBANcliente.StartsWith("ES") Then
                                        IBANcliente = Microsoft.VisualBasic.Right(IBANcliente, 20)

                                    End If

                                    ' The BIC is looked up from the account and the IBAN check
                                    ' prefix is computed from it with spaces removed. Either one
                                    ' coming back empty rejects the bill.
                                    sbBIC = SepaOPP.CodigoBic_SWIFT(Trim(IBANcliente))
                                    sbIBAN = SepaOPP.CalculaIBAN(Replace(IBANcliente, " ", ""), "ES")
                                    If Trim(sbIBAN) = "" Then
                                        Impexito = "EL CLIENTE " & Ns.KField(1) & " " & Trim(Ns.KField(2)) & " NO TIENE IBAN. NO SE INCLUIRA EN EL FICHERO DE COBRO"
                                    Else
                                        If Trim(sbBIC) = "" Then
                                            Impexito = "EL CLIENTE " & Ns.KField(1) & " " & Trim(Ns.KField(2)) & " NO TIENE BIC. NO SE INCLUIRA EN EL FICHERO DE COBRO"
                                        Else

                                            With objDetalle

                                                .Nombre = Ns0.KField(2).Trim
                                                ' The IBAN sent is the computed prefix followed by
                                                ' the account without spaces, for example "ES" plus
                                                ' check digits plus the 20 account digits.
                                                .IBAN = sbIBAN & Replace(Trim(IBANcliente), " ", "")
                                                .Bic = sbBIC

                                                ' Controlamos el mandato está o no vacío, debemos tener para coger los datos a
                                                ' o bien el mandato de la base de datos de mandatos , o bien compleetarlo
                                                'con la ficha del cliente

                                                'Si el mandato  está vacío , leemos la ficha del cliente
                                                '          NO esta vacío, leemos la base de datos de mandatos.

                                                Dim FechadSus As String = CStr(Nsl.KField(9).Trim)
                                                ' Field 9 is tested here as the mandate reference.
                                                ' When it is blank, the mandate id is field 6 joined
                                                ' to the IBAN, upper-cased, and the signature date
                                                ' is a fixed value.
                                                If Trim(FechadSus) = "" Then
                                                    'Si está vacío el mandato , hay que coger la ficha del cliente
                                                    .Mandato_MndtId = UCase(Trim(Nsl.KField(6)) + Trim(.IBAN))


                                                    .FechaFirmaMandato = "2009-10-31"
                                                Else


                                                    'El mandato es el mismo que el de la tabla de mandatos
                                                    .Mandato_MndtId = Nsl.KField(9).Trim

                                                    ' La fecha de firma , es la fecha de firma de la tabla de mandatos

                                                    If Trim(Nsl.KField(8)) = "" Then

                                                        .FechaFirmaMandato = "2009-10-31"


                                                    Else
                                                        ' The signature date in field 8 is converted with
                                                        ' the current culture's date rules and written in
                                                        ' ISO form, for example 31/01/2020 read as day-first
                                                        ' gives "2020-01-31".
                                                        fechaMand = CType(Nsl.KField(8), Date)
                                                        .FechaFirmaMandato = fechaMand.ToString("yyyy-MM-dd")


                                                    End If

                                                End If


                                                ' Only 0 gives a first debit; 1 and every other
                                                ' value, including the 9 that DOQ19XMLSEPA passes,
                                                ' give a recurrent debit.
                                                If Toperacion = 0 Then
                                                    .TipoTransaccion = Sepa.SeqTp.DeudaPrimera

                                                ElseIf Toperacion = 1 Then
                                                    .TipoTransaccion = Sepa.SeqTp.DeudaRecurrente

                                                    'si es nulo la marca lo dejamos en FRST


                                                Else

                                                    .TipoTransaccion = Sepa.SeqTp.DeudaRecurrente
                                                End If


                                                ' When no charge date was passed, the invoice date
                                                ' is used. Date.Parse throws on text it cannot read,
                                                ' and that exception stops the whole order through
                                                ' the rethrow below.
                                                If Esmultiple Then

                                                    ' importante
                                                    ' para la SEPA2 la fecha de cobro no puede estar fuera del rango  de Hace 14 dias o superior a 60 dias
                                                    '
                                                    If Trim(fechaCargo) = "" Then fechaCargo = FechaFact

                                                    ' The collection date is written in ISO form,
                                                    ' yyyy-MM-dd.
                                                    Dim fecha As Date = Date.Parse(fechaCargo)

                                                    .FechaCobro = fecha.ToString("yyyy-MM-dd")
                                                End If




                                                ' Necesitamos que de algun modo relacione con el cliente para actualizar la marca de remesado
                                                Strabono = ""
                                                ' Nfactura is already non-empty at this point,
                                                ' because bills without a reference are skipped
                                                ' above.
                                                If Trim(Nfactura) = "" Then Nfactura = Ns.KField(32)
                                                Strabono = Ns.KField(6)

                                                ' The amount is the bill's field 6 as text converted
                                                ' with the current culture, so a value such as
                                                ' "120,50" reads as 120.5 under a Spanish culture.
                                                .Importe = CDbl(Strabono)
                                                ' The bill reference travels in the free-text field
                                                ' so the collected bill can be matched back to its
                                                ' record.
                                                .Informacion_libre = Nfactura
                                            End With

                                            'AÑADIMOS EL OBJETO TRANSFERENCIAS
                                            DDsepa.AñadirDetalle(objDetalle)

                                            ' A fresh object is created after each add, so the
                                            ' next bill does not overwrite the detail that was
                                            ' just handed to DDsepa.
                                            objDetalle = New Sepa.Detalles

                                        End If

                                    End If
                                Else
                                    ' Accounts shorter than 20 characters are reported rather than
                                    ' sent.
                                    Impexito = Impexito & "El cliente no tiene una cuenta correcta. No se incluira en el fichero del cobro" & vbCr


                                End If


                            Else
                                Impexito = Impexito & "El cliente no tiene cuenta corriente. No se incluira en el fichero del cobro" & vbCr

                            End If

                            ' A bill left out of the file is reported.
                            If Trim(Impexito) <> "" Then
                                ' Each rejection line is the bill's field 1, a tab, the message
                                ' and a carriage return; DOQ19XMLSEPA returns these lines when no
                                ' detail was accepted.
                                sbmal.Append(Ns.KField(1).Trim)
                                sbmal.Append(vbTab)
                                sbmal.Append(Impexito)
                                sbmal.Append(vbCr)

                            End If

                        End If
                    End If

                End If
            Next

        Catch ex As Exception
            ' A bill that cannot be read stops the order, so no file is made with only part of them.
            Throw
        End Try
        ' Only the last bill's message is returned, and it is empty if that bill was accepted.
        Return Impexito
    End Function
    ''' <summary>
    ''' Parametros is "NAME|value". The value's text is written, in the system default encoding, as
    ''' the whole content of the counter file, replacing what was there. The result is "OK" or
    ''' "ERROR", and DOQ19XMLSEPA ignores it.
    ''' </summary>
    Public Function Setcontador2(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String) As String
        Dim words() As String = Split(Parametros, "|")
        Dim Tipodoc As String = words(0)
        Dim Contenidofich As String = words(1)
        Dim strFileDir As String
        Dim sw As System.IO.FileStream = Nothing
        Try
            ' When CGLOBAL is "1", every company shares one counter file in the global folder;
            ' otherwise the file name also carries the company suffix from GetComun. Getcontador2
            ' resolves the path the same way, so both always read and write the same file.
            If Main1.GetTotal("CGLOBAL", Datosdir, EmpresaCn) = "1" Then
                strFileDir = Globaldatadir + Tipodoc + ".nsg"
            Else
                strFileDir = Datosdir + Tipodoc + Main1.GetComun(EmpresaCn, Datosdir) + ".nsg"
            End If

            Dim myEncoding As System.Text.Encoding = Text.Encoding.Default
            ' FileMode.Create truncates an existing file, so a shorter value leaves no trailing
            ' digits from the old one. FileShare.None blocks other access while the file is being
            ' written.
            sw = New System.IO.FileStream(strFileDir, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(sw)
            Dim bytes() As Byte = myEncoding.GetBytes(Contenidofich)
            bw.Write(bytes)

            Setcontador2 = "OK"

        Catch ex As Exception
            Setcontador2 = "ERROR"
        Finally
            If sw IsNot Nothing Then sw.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the counter named by the first "|" field of Parametros from the same file that
    ''' Setcontador2 writes, and returns it padded to six digits.
    ''' </summary>
    Public Function Getcontador2(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String) As String
        Dim words() As String = Split(Parametros, "|")
        Dim Tipodoc As String = words(0)

        Dim lon As Integer
        Dim strFileDir As String
        Dim myEncoding As System.Text.Encoding = Text.Encoding.Default
        ' At most 26 bytes are read; Val takes the leading number from them, so "42" gives
        ' "000042" and an empty file gives "000000".
        lon = 26
        If Main1.GetTotal("CGLOBAL", Datosdir, EmpresaCn) = "1" Then
            strFileDir = Globaldatadir + Tipodoc + ".nsg"
        Else
            strFileDir = Datosdir + Tipodoc + Main1.GetComun(EmpresaCn, Datosdir) + ".nsg"
        End If

        Dim sr As System.IO.FileStream = Nothing
        Try

            sr = New System.IO.FileStream(strFileDir, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)

            Dim br As BinaryReader = New BinaryReader(sr)
            Dim Cad As String = myEncoding.GetString(br.ReadBytes(lon))

            sr.Close()

            Getcontador2 = Format(Val(Cad), "000000")

        Catch ex As Exception
            ' Any read error returns "000001", so the caller's increment yields 000002 rather than
            ' stopping.
            Getcontador2 = Format(1, "000000")
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns nine configuration totals joined with "|", in a fixed order. Grabarconfig2 reads the
    ''' same keys back from fields 1, 2 and 4 to 10 of its input. On error it returns the exception
    ''' message, not a marker.
    ''' </summary>
    Public Function LeerConfig2(ByVal Parametros As String, ByVal Datosdir As String,
                            ByVal EmpresaCn As String) As String

        Dim sb As New Text.StringBuilder

        Try

            sb.Append(Main1.GetTotal("EFECTOS1", Datosdir, EmpresaCn) & "|")
            sb.Append(Main1.GetTotal("EFECTOS2", Datosdir, EmpresaCn) & "|")
            sb.Append(Main1.GetTotal("CarteraUltimaPenultima", Datosdir, EmpresaCn) & "|")
            sb.Append(Main1.GetTotal("FECHACARTERA", Datosdir, EmpresaCn) & "|")
            sb.Append(Main1.GetTotal("TitulosCartera", Datosdir, EmpresaCn) & "|")
            sb.Append(Main1.GetTotal("MarcarEfectos", Datosdir, EmpresaCn) & "|")
            sb.Append(Main1.GetTotal("MarcaEfectos", Datosdir, EmpresaCn) & "|")
            sb.Append(Main1.GetTotal("DescCarteraPerso", Datosdir, EmpresaCn) & "|")
            sb.Append(Main1.GetTotal("DescripcionEfectos", Datosdir, EmpresaCn))

            LeerConfig2 = sb.ToString

        Catch ex As Exception

            LeerConfig2 = ex.Message

        End Try



    End Function
    ''' <summary>
    ''' Saves the portfolio settings from the "|" fields of Parametros; fields 0 and 3 are not read.
    ''' Values are saved one at a time, so a missing field raises, returns "ERROR", and leaves the
    ''' keys before it already saved.
    ''' </summary>
    Public Function Grabarconfig2(ByVal Parametros As String, ByVal Datosdir As String,
                            ByVal EmpresaCn As String) As String


        Dim words() As String = Split(Parametros, "|")

        Try


            'cUENTAS CONTABLES
            Main1.PutTotal("EFECTOS1", words(1), Datosdir + EmpresaCn)
            Main1.PutTotal("EFECTOS2", words(2), Datosdir + EmpresaCn)

            ' Only "1" turns the option on; any other text is saved as "0".
            If words(4) = "1" Then
                Main1.PutTotal("CarteraUltimaPenultima", "1", Datosdir + EmpresaCn)
            Else
                Main1.PutTotal("CarteraUltimaPenultima", "0", Datosdir + EmpresaCn)
            End If


            Main1.PutTotal("FECHACARTERA", words(5), Datosdir + EmpresaCn)
            Main1.PutTotal("TitulosCartera", words(6), Datosdir + EmpresaCn)
            Main1.PutTotal("MarcarEfectos", words(7), Datosdir + EmpresaCn)
            Main1.PutTotal("MarcaEfectos", words(8), Datosdir + EmpresaCn)
            Main1.PutTotal("DescCarteraPerso", words(9), Datosdir + EmpresaCn)
            Main1.PutTotal("DescripcionEfectos", words(10), Datosdir + EmpresaCn)


            Grabarconfig2 = "OK"

        Catch ex As Exception
            Grabarconfig2 = "ERROR"

        End Try


    End Function
    ''' <summary>
    ''' Parametros is comma-separated: the company NIF, then EFECT bookmarks. The company's active
    ''' bank record is checked first, and the first missing piece ends the check with a message.
    ''' Each bill's customer is then checked for a NIF and an active account, and problems are
    ''' joined with "&lt;br&gt;". The result is "OK", the messages, or "" on an exception.
    ''' </summary>
    Public Function ComprobarCCCenCuentas(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String) As String

        Dim words() As String = Split(Parametros, ",")

        Dim nsCuentaBanc As New NSFile("", "", False)
        Dim Cadereturn As New System.Text.StringBuilder
        Dim nsdatos As New NSFile("", "", False)

        Dim Code1 = words(0)
        Dim Indice As Integer
        Dim CC_Numerocuenta As String
        Dim CC_tipocuenta As String
        Dim CC_Nifcliente As String


        Try
            AlriRia.MainMenu.SharedSubs.OpenTable(nsdatos, Datosdir + EmpresaCn, "Efect", Datosdir)

            With nsCuentaBanc
                .OpenFile(Globaldatadir + "DATCC00.nsd", System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                ' Only an active record for the company NIF counts. Field 2 is the account and
                ' field 10 is the creditor identifier, as the messages below show.
                .Filter("nif =" & Trim(Code1) & " and activa = 1")
                .MoveFirst()

                If .RecordCount <> 0 Then
                    ' An IBAN longer than 20 characters loses its first four, the country code and
                    ' check digits, so a 24-character Spanish IBAN leaves the 20-digit account.
                    If Len(Trim(.KField(2))) > 20 Then

                        CC_Numerocuenta = Mid(Trim(.KField(2)), 5)
                    Else
                        CC_Numerocuenta = Trim(.KField(2))

                    End If

                    CC_tipocuenta = Trim(.KField(10))

                    Dim CC_tipopago As String = Trim(.KField(9))
                    Dim CC_concepto As String = Trim(.KField(8))

                    Dim CC_Titularcuenta As String = Trim(.KField(13))

                    'Revisamos los totales

                    If Trim(CC_Numerocuenta) = "" And Trim(CC_tipocuenta) = "" Then

                        'Sin cuenta bancaria.
                        Cadereturn.Append("Revise la configuración de cuentas bancarias en Personalización/Datos bancarios de SelvoRio. Faltan los siguientes campos:" & vbCrLf & "Iban" & vbCrLf & "IdAcreedor")
                        ComprobarCCCenCuentas = Cadereturn.ToString

                        Exit Function
                    Else
                        If Trim(CC_tipocuenta) = "" Then
                            'Tenemos cuenta , pero falta el idacreedor
                            Cadereturn.Append("EL IDAcreedor/IDDeudor DE LA EMPRESA NO EXISTE")


                            ComprobarCCCenCuentas = Cadereturn.ToString
                            Exit Function

                        End If
                        If Trim(CC_Numerocuenta) = "" Then
                            Cadereturn.Append("LA EMPRESA NO TIENE CUENTA CORRIENTE")


                            ComprobarCCCenCuentas = Cadereturn.ToString
                            Exit Function
                        End If

                    End If
                Else
                    Cadereturn.Append("LA EMPRESA NO TIENE CUENTA CORRIENTE ASIGNADA")


                    ComprobarCCCenCuentas = Cadereturn.ToString
                    Exit Function
                End If



            End With


            With nsdatos

                ' Index 0 is the company NIF, so the bills start at 1; blank entries from a
                ' trailing comma are skipped.
                For Indice = 1 To words.Count - 1
                    If Trim(words(Indice)) <> "" Then
                        .BookMark = words(Indice)

                        'variables que vamos a localizar

                        CC_Nifcliente = LgVarios.GetNif(.KField(2), Datosdir, EmpresaCn)

                        If Trim(CC_Nifcliente) = "" Then
                            Cadereturn.Append(.KField(2).Trim & " no tiene NIF")

                            Cadereturn.Append("<br>")
                        Else
                            With nsCuentaBanc
                                ' This filter replaces the company filter on the same table, which
                                ' is no longer needed at this point.
                                .Filter("nif =" & Trim(CC_Nifcliente) & " and activa = 1")

                                .MoveFirst()
                                ' A customer whose active record has a blank account, or who has
                                ' no active record, gets the "no account" message.
                                If Trim(.KField(2)) = "" Then
                                    Cadereturn.Append(nsdatos.KField(2).Trim & " no tiene Cuenta Bancaria asignada")

                                    Cadereturn.Append("<br>")
                                End If
                            End With

                        End If
                    End If

                Next
            End With

            If Trim(Cadereturn.ToString) <> "" Then
                ComprobarCCCenCuentas = Cadereturn.ToString
            Else
                ComprobarCCCenCuentas = "OK"

            End If


        Catch ex As Exception
            ComprobarCCCenCuentas = ""
        Finally
            nsCuentaBanc.CloseDB()
            nsdatos.CloseDB()


        End Try


    End Function
    ''' <summary>
    ''' Losdatos fields split by "|": 0 is a comma list of EFECT bookmarks, 1 goes into every line's
    ''' second column, the first character of 2 is the mark written to each posted bill, 5 goes into
    ''' the last column, and 6 set to "1" folds the portfolio side into one line per portfolio. It
    ''' returns CSV journal lines, an "ERROR:" message, or "" on an exception.
    ''' </summary>
    Public Function ContabilizarCartera(ByVal Losdatos As String, ByVal DATOSDIR As String, ByVal LAEMPRESA As String, ByVal ConfigDir As String) As String
        'Algaritmo para contabilizar las remesas . 
        Dim Words() As String
        Words = Split(Losdatos, "|")
        Dim Claves() As String
        Claves = Split(Words(0), ",")
        Dim AsientoActivo As String

        Dim indice As Integer
        Dim cartera As Integer

        Dim nsefecto As New NSFile("", "", False)
        Dim Sba As New Text.StringBuilder
        ' Codigos(n) holds the ledger account of portfolio n, from 1 to 99, so a portfolio number
        ' from a bill can index it directly.
        Dim Codigos(99) As String
        Dim Codigoactivo As String = ""
        Dim Asiento As String = Words(1)
        Dim Concepto As String = ""

        Dim ConceptoAsiento As String = Words(4)
        Dim sumatoria As Double
        Dim Ordenesdebehaber(1) As Byte
        Dim Importe As Double
        ' Bills are marked as posted only once all of them have gone through.
        Dim Marcados As New List(Of String)
        ' The summary line of each portfolio: debit positive, credit negative.
        Dim Sumas(99) As Double


        Dim Clavexcartera As String
        Dim Efectos03 As String()
        Dim NumeroAsiento As String = Words(5)
        Dim Listadoindividual As Integer = Words(6)

        ' The CARTERA concept is a tab-separated list. Entry k is taken as portfolio k+1, and
        ' characters 30 to 39 hold its account, so the entries must be in portfolio order. More
        ' than 99 entries raise here, before the Try.
        Clavexcartera = AlriRia.MainMenu.SharedSubs.LeerConcepto2("CARTERA", ConfigDir)

        Efectos03 = Split(Clavexcartera, vbTab)

        For indice = 0 To Efectos03.Count - 1
            Codigos(indice + 1) = Mid(Efectos03(indice), 30, 10)

        Next


        Try
            'Recorremos los archivos comprobando 

            AlriRia.MainMenu.SharedSubs.OpenTable(nsefecto, DATOSDIR + LAEMPRESA, "Efect", DATOSDIR)
            AsientoActivo = ""


            With nsefecto
                For indice = 0 To Claves.Count - 1
                    If Claves(indice).Trim <> "" Then

                        .BookMark = Claves(indice)

                        Codigoactivo = .KField(2)
                        Concepto = .KField(1)
                        ' Amounts are rounded to two decimals before being written or added up.
                        Importe = Main1.RoundD(CDbl(.KField(6)), 2)


                        Dim NumeroCartera = .KField(5).Trim
                        'Sacamos el numero de cartera para saber la cuenta que nos corresponde
                        If NumeroCartera = "" Then
                            'Por defecto , si está vacío se coge la 01

                            cartera = 1
                            If Codigos(cartera).Trim = "" Then


                                'Importante . Debemos revisar si la cartera está activada .En caso de no estarlo , el programa marca ERROR.
                                ContabilizarCartera = "ERROR: La cartera 01 no tiene cuenta contable configurada."
                                Exit Function
                            Else
                                .Edit()
                                .KField(5) = "01"
                                .Update()
                            End If
                        Else
                            ' Portfolio text must be a whole number from 1 to 99 so that it stays
                            ' inside the Codigos and Sumas arrays; "03" passes, while "3A" and
                            ' "00" are rejected.
                            If Not Integer.TryParse(NumeroCartera, cartera) OrElse cartera < 1 OrElse cartera > 99 Then
                                ContabilizarCartera = "ERROR: La cartera del apunte no es válida."
                                Exit Function
                            End If

                        End If

                        ' Any bill whose portfolio has no configured account ends the whole run.
                        ' No bill has been marked yet, because marking happens after the loop.
                        If Codigos(cartera).Trim = "" Then


                            'Importante . Debemos revisar si la cartera está activada .En caso de no estarlo , el programa marca ERROR.
                            ContabilizarCartera = "ERROR: La cartera " & Microsoft.VisualBasic.Right("00" & CInt(cartera), 2) & " no tiene cuenta contable configurada."

                            Exit Function

                        Else

                            ' With the custom description switched on, the line text comes from
                            ' the template; otherwise it is "Vto. " plus field 1 and field 3, with
                            ' commas turned into spaces so they cannot split the CSV line.
                            If Main1.GET_TOTAL("DescCarteraPerso", DATOSDIR & LAEMPRESA) = "1" Then

                                ConceptoAsiento = LeeDescripcionPersonalizada(nsefecto, DATOSDIR & LAEMPRESA)

                            Else
                                ConceptoAsiento = Replace("Vto. " & Concepto & " " & Trim(.KField(3)), ",", " ")


                            End If

                            ' For accounts starting with "43", the portfolio line goes on side 1
                            ' and the bill's account on side 2; for any other account the sides
                            ' are swapped. Side 1 amounts are written positive and side 2 amounts
                            ' negative.
                            If Microsoft.VisualBasic.Mid(Codigoactivo, 1, 2) = "43" Then
                                Ordenesdebehaber(0) = 1
                                Ordenesdebehaber(1) = 2

                            Else
                                Ordenesdebehaber(0) = 2
                                Ordenesdebehaber(1) = 1

                            End If


                            ' Each journal line is account, field 1 value, blank, concept, side,
                            ' amount, blank, entry number, followed by CRLF. For example, 120.5 on
                            ' a "43" account gives the portfolio account with side 1 and " 120.5"
                            ' (Str puts a space before positives), then the bill account with side
                            ' 2 and "-120.5".
                            If Listadoindividual <> 1 Then
                                'Debe------

                                Sba.Append(Codigos(cartera).Trim)

                                Sba.Append(",")
                                Sba.Append(Asiento)
                                Sba.Append(",")
                                Sba.Append("")
                                Sba.Append(",")
                                Sba.Append(ConceptoAsiento.Trim)
                                Sba.Append(",")
                                Sba.Append(Ordenesdebehaber(0))
                                Sba.Append(",")
                                If Ordenesdebehaber(0) = 1 Then
                                    Sba.Append(Str(Importe))
                                Else
                                    Sba.Append(Str(-Importe))
                                End If
                                Sba.Append(",")
                                Sba.Append("")
                                Sba.Append(",")
                                Sba.Append(NumeroAsiento)
                                Sba.Append(vbCrLf)


                            Else
                                ' Acumulamos el importe para meterlo todo en una linea
                                Sumas(cartera) += If(Ordenesdebehaber(0) = 1, Importe, -Importe)

                            End If


                            'Haber------------
                            Sba.Append(Codigoactivo.Trim)

                            Sba.Append(",")
                            Sba.Append(Asiento)
                            Sba.Append(",")
                            Sba.Append("")
                            Sba.Append(",")
                            Sba.Append(ConceptoAsiento.Trim)
                            Sba.Append(",")
                            Sba.Append(Ordenesdebehaber(1))
                            Sba.Append(",")


                            If Ordenesdebehaber(1) = 1 Then
                                Sba.Append(Str(Importe))
                            Else
                                Sba.Append(Str(-Importe))
                            End If

                            Sba.Append(",")
                            Sba.Append("")
                            Sba.Append(",")
                            Sba.Append(NumeroAsiento)
                            Sba.Append(vbCrLf)

                            Marcados.Add(Claves(indice))
                        End If
                    End If
                Next
                ' Marking only after the loop means that an "ERROR" return leaves no bill marked,
                ' apart from the portfolio "01" saved earlier.
                For Each Marcado In Marcados
                    .BookMark = Marcado
                    .Edit()
                    .KField(7) = Mid(Words(2), 1, 1)
                    .Update()
                Next

                ' Each portfolio's summary line follows all the bill lines. The sign of its signed
                ' sum picks the side: a 300 charge and a 100 credit on portfolio 02 give 200,
                ' written on side 1 as " 200". The concept used is the last bill's.
                If Listadoindividual = 1 Then
                    'LANZAMOS EL TOTAL de cada cartera
                    For cartera = 1 To 99
                        If Sumas(cartera) = 0 Then Continue For
                        Ordenesdebehaber(0) = If(Sumas(cartera) > 0, 1, 2)
                        sumatoria = Math.Abs(Sumas(cartera))
                        Sba.Append(Codigos(cartera).Trim)

                        Sba.Append(",")
                        Sba.Append(Asiento)
                        Sba.Append(",")
                        Sba.Append("")
                        Sba.Append(",")
                        Sba.Append(ConceptoAsiento.Trim)
                        Sba.Append(",")
                        Sba.Append(Ordenesdebehaber(0))
                        Sba.Append(",")
                        If Ordenesdebehaber(0) = 1 Then
                            Sba.Append(Str(sumatoria))
                        Else
                            Sba.Append(Str(-sumatoria))
                        End If
                        Sba.Append(",")
                        Sba.Append("")
                        Sba.Append(",")
                        Sba.Append(NumeroAsiento)
                        Sba.Append(vbCrLf)
                    Next

                End If
                ContabilizarCartera = Sba.ToString

            End With
        Catch ex As Exception
            ' An exception returns "" and the Finally still closes the table. Bills marked before
            ' the failure keep their mark.
            ContabilizarCartera = ""
        Finally
            nsefecto.CloseDB()

        End Try
    End Function
    ''' <summary>
    ''' Fills the DescripcionEfectos template with fields of the current EFECT record, such as
    ''' &lt;CUENTA&gt; for field 2 and &lt;IMPORTE&gt; for field 6. InStr checks the upper-cased
    ''' text, but Replace matches only the upper-case spelling of each placeholder.
    ''' </summary>
    Private Function LeeDescripcionPersonalizada(ByVal nsfefect As NSFile, ByVal Losdatosdir As String) As String
        Dim CadenaDescricpcion As String
        CadenaDescricpcion = Main1.GET_TOTAL("DescripcionEfectos", Losdatosdir)

        'Existen 2 maneras para recomponer el titulo de la linea de cartera
        '1- A traves de la marca de identificacion
        '2- Directamente por los campos de la linea de cartera

        'Se ha optado para ambas por la utilización de la directa a traves del contenido.
        'Hay que usar los siguientes codigos:
        '<fecha vencimiento>
        '<cuenta>
        '<titulo cuenta>
        '<cartera/Banco>
        '<notas>
        '<importe>
        '<marca para modificacion>
        '<fech Contable>
        '<asiento contable>

        If InStr(CadenaDescricpcion.ToUpper, "<FECHA VENCIMIENTO>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<FECHA VENCIMIENTO>", nsfefect.KField(1))

        End If

        If InStr(CadenaDescricpcion.ToUpper, "<CUENTA>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<CUENTA>", nsfefect.KField(2))

        End If

        If InStr(CadenaDescricpcion.ToUpper, "<TITULO CUENTA>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<TITULO CUENTA>", nsfefect.KField(3))

        End If


        If InStr(CadenaDescricpcion.ToUpper, "<CARTERA/BANCO>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<CARTERA/BANCO>", nsfefect.KField(5))

        End If


        If InStr(CadenaDescricpcion.ToUpper, "<NOTAS>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<NOTAS>", nsfefect.KField(4))

        End If


        If InStr(CadenaDescricpcion.ToUpper, "<IMPORTE>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<IMPORTE>", nsfefect.KField(6))

        End If


        If InStr(CadenaDescricpcion.ToUpper, "<MARCA PARA MODIFICACION>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<MARCA PARA MODIFICACION>", nsfefect.KField(7))

        End If


        If InStr(CadenaDescricpcion.ToUpper, "<FECHA CONTABLE>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<FECHA CONTABLE>", nsfefect.KField(8))

        End If


        If InStr(CadenaDescricpcion.ToUpper, "<ASIENTO CONTABLE>") Then
            CadenaDescricpcion = CadenaDescricpcion.Replace("<ASIENTO CONTABLE>", nsfefect.KField(9))

        End If

        ' Commas become spaces because ContabilizarCartera writes the description as one column of
        ' a comma-separated line.
        CadenaDescricpcion = CadenaDescricpcion.Replace(",", " ")

        Return CadenaDescricpcion.Trim

    End Function
    ''' <summary>
    ''' Adds or edits a DATCC00 bank record. When editing, Words(0) is the bookmark and the other
    ''' "|" fields go to fields 4, 5 and 8 to 12, with field 13 taken from the portfolio's
    ''' configured account. When adding, Words(0) is the NIF, Words(1) a Spanish account and
    ''' Words(2) an optional foreign one. The result is "OK" or a message starting with "ERROR:".
    ''' </summary>
    Public Function GrabarCuentasBancarias(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String, ByVal Configdir As String, ByVal Modificando As Boolean) As String

        Dim Words() As String = Split(Parametros, "|")

        Dim nsCuentaBanc As New NSFile("", "", False)

        Try

            With nsCuentaBanc
                .OpenFile(Globaldatadir + "DATCC00.nsd", System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                If Modificando Then
                    .BookMark = CInt(Words(0))
                    .Edit()
                    .KField(8) = Words(2).Trim
                    .KField(9) = Words(3).Trim
                    .KField(5) = Words(8).Trim
                    .KField(4) = Words(4).Trim
                    .KField(10) = Words(5).Trim
                    .KField(11) = Words(6).Trim
                    ' Only the first two characters of the portfolio text are kept, so "03
                    ' Remesas" stores "03", and CuentaContableCartera finds its ledger account
                    ' from that code.
                    Dim CarteraCC As String = Left(Words(7).Trim, 2)
                    .KField(12) = CarteraCC
                    .KField(13) = CuentaContableCartera(CarteraCC, Configdir)
                    .Update()
                Else

                    Dim SepaValidator As New WsDatosBancarios
                    Dim SpanishAccountText As String = Words(1).Trim
                    Dim ForeignAccountText As String = If(Words.Length > 2, Words(2).Trim, "")
                    Dim CC_cuenta As String = ""
                    Dim CuentaValida As Boolean = False

                    ' The Spanish account is expanded to an IBAN and validated first. If it is
                    ' missing or invalid, a foreign account of up to 35 characters is accepted
                    ' upper-cased with no further check.
                    If SpanishAccountText <> "" Then
                        CC_cuenta = SepaValidator.GenerateSpanishIBAN(SpanishAccountText)
                        CuentaValida = SepaValidator.IsValidSpanishIBAN(CC_cuenta)
                    End If

                    If Not CuentaValida AndAlso ForeignAccountText <> "" Then
                        If ForeignAccountText.Length > 35 Then
                            GrabarCuentasBancarias = "ERROR: La cuenta extranjera no puede superar 35 dígitos."
                            Exit Function
                        End If
                        CC_cuenta = ForeignAccountText.ToUpper()
                        CuentaValida = True
                    End If

                    ' The message names the Spanish account when one was given and failed;
                    ' otherwise it asks for any account.
                    If Not CuentaValida Then
                        If SpanishAccountText <> "" Then
                            GrabarCuentasBancarias = "ERROR: La cuenta española no es válida."
                            Exit Function
                        End If
                        GrabarCuentasBancarias = "ERROR: Debe indicar una cuenta bancaria."
                        Exit Function
                    End If


                    If CuentaValida Then
                        Dim CarteraDefecto As String = CuentaContableCartera("01", Configdir)

                        Dim AñoCC As Integer = Year(Now.ToShortDateString)


                        ' The timestamp is day, month, two-digit year, hour, minute and second,
                        ' each zero-padded to two digits, giving 12 digits such as "050324140709".
                        Dim strFechasinHora As String = Microsoft.VisualBasic.Right("00" & Now.Day, 2) & Microsoft.VisualBasic.Right("00" & Now.Month, 2) & Microsoft.VisualBasic.Right(AñoCC, 2)

                        Dim strHoras As String = Microsoft.VisualBasic.Right("00" & Now.Hour, 2) & Microsoft.VisualBasic.Right("00" & Now.Minute, 2) & Microsoft.VisualBasic.Right("00" & Now.Second, 2)
                        Dim strFechaTexto As String = strFechasinHora & strHoras

                        ' New records start with field 5 set to "0", so DOQ19XMLSEPA will not pick
                        ' them as the company's own account until they are edited to "1".
                        .AddNew()
                        .KField(1) = strFechaTexto
                        .KField(2) = CC_cuenta
                        .KField(3) = Trim(Words(0))
                        .KField(4) = "000"
                        .KField(5) = "0"
                        ' Field 7 stores "0|account|date|NIF+account|" followed by a tab, and
                        ' LeerCuentasBancarias reads positions 2 and 3 of it.
                        .KField(7) = "0|" & CC_cuenta & "|" & Now.ToShortDateString & "|" & UCase(Trim(Words(0))) & CC_cuenta & "|" & vbTab
                        .KField(5) = "0"
                        .KField(8) = Now.ToShortDateString
                        ' Field 9 holds the upper-cased NIF followed by the account; AñadeLinea
                        ' uses field 9 as the mandate reference.
                        .KField(9) = UCase(Trim(Words(0))) & CC_cuenta
                        .KField(10) = ""
                        .KField(11) = ""
                        ' New accounts are assigned portfolio 01 and its configured ledger
                        ' account.
                        .KField(12) = "01"
                        .KField(13) = CarteraDefecto

                        nsCuentaBanc.Update()
                    End If
                End If

                GrabarCuentasBancarias = "OK"


            End With

        Catch ex As Exception
            GrabarCuentasBancarias = "ERROR: " & ex.Message
        Finally

            nsCuentaBanc.CloseDB()


        End Try

    End Function
    ''' <summary>
    ''' Returns characters 30 to 39, trimmed, of the first CARTERA entry starting with the code, so
    ''' "01" takes the account from the entry that begins with "01". It returns "" when no entry
    ''' matches.
    ''' </summary>
    Private Function CuentaContableCartera(ByVal CodigoCartera As String, ByVal Configdir As String) As String
        Dim Carterastxt As String() = Split(AlriRia.MainMenu.SharedSubs.LeerConcepto2("CARTERA", Configdir), vbTab)
        For Each Carteratxt As String In Carterastxt
            If Carteratxt.StartsWith(CodigoCartera) Then
                CuentaContableCartera = Mid(Carteratxt, 30, 10).Trim
                Exit Function
            End If
        Next
        CuentaContableCartera = ""
    End Function
    ''' <summary>
    ''' Deletes the DATCC00 record at the bookmark given in Parametros. A bookmark of 0 deletes
    ''' nothing but still returns "OK". Text that is not a number raises from CInt before the Try.
    ''' </summary>
    Public Function BorrarCuentasBancarias(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String) As String
        Dim sb As New System.Text.StringBuilder

        Dim lineaseleccionada As Integer = CInt(Parametros)

        Dim nsdatos As New NSFile("", "", False)


        Try

            With nsdatos
                .OpenFile(Globaldatadir + "DATCC00.nsd", System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                If lineaseleccionada <> 0 Then
                    .BookMark = lineaseleccionada
                    .Delete(.BookMark)

                End If
            End With
            BorrarCuentasBancarias = "OK"

        Catch ex As Exception

            BorrarCuentasBancarias = "ERROR"
        Finally

            nsdatos.CloseDB()


        End Try

    End Function
    ''' <summary>
    ''' Returns every field of the DATCC00 record at the given bookmark, trimmed, each followed by
    ''' "|". Bookmark 0 gives "" and an error gives "".
    ''' </summary>
    Public Function LeerRegistroCCC(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String) As String

        Dim sb As New System.Text.StringBuilder

        Dim lineaseleccionada As Integer = CInt(Parametros)

        Dim nsdatos As New NSFile("", "", False)

        Dim indice As Integer


        Try

            With nsdatos
                .OpenFile(Globaldatadir + "DATCC00.nsd", System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                If lineaseleccionada <> 0 Then
                    .BookMark = lineaseleccionada
                    For indice = 1 To .FieldCount

                        sb.Append(Trim(.Fields(indice)) & "|")
                    Next

                End If
            End With

            LeerRegistroCCC = sb.ToString

        Catch ex As Exception

            LeerRegistroCCC = ""
        Finally

            nsdatos.CloseDB()


        End Try

    End Function

    ''' <summary>
    ''' Lists the DATCC00 records for the NIF in the first "|" field. Each row holds the bookmark,
    ''' account, IBAN, BIC, fields 5, 4 and 10 to 13, and an image path, separated by tabs and ended
    ''' with a carriage return.
    ''' </summary>
    Public Function LeerCuentasBancarias(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String) As String

        Dim words() As String = Split(Parametros, "|")
        Dim nscuentabancaria As New NSFile("", "", False)
        Dim sb As New System.Text.StringBuilder
        Dim losCampos() As String
        Dim Iban As String
        Dim BIC As String
        Dim imgBorrar As String = "images/borrar.png"

        Try


            With nscuentabancaria
                .OpenFile(Globaldatadir + "DATCC00.nsd", System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                .Filter("NIF =" & words(0).Trim)
                .MoveFirst()


                'Mostrar todos los campos extraidos de configuración.
                While Not .Eof
                    Iban = ""
                    BIC = ""
                    ' IBAN and BIC are first taken from positions 2 and 3 of field 7, then
                    ' replaced by fields 8 and 9 when those are not blank.
                    losCampos = Split(.KField(7), "|")
                    If losCampos.Count >= 2 Then
                        Iban = losCampos(2).Trim
                    End If
                    If losCampos.Count >= 3 Then
                        BIC = losCampos(3).Trim
                    End If

                    If .KField(8).Trim <> "" Then Iban = .KField(8).Trim
                    If .KField(9).Trim <> "" Then BIC = .KField(9).Trim

                    sb.Append(.BookMark)
                    sb.Append(vbTab & .KField(2))
                    sb.Append(vbTab & Iban)
                    sb.Append(vbTab & BIC)
                    sb.Append(vbTab & .KField(5))
                    sb.Append(vbTab & .KField(4))

                    sb.Append(vbTab & .KField(10))
                    sb.Append(vbTab & .KField(11))
                    sb.Append(vbTab & .KField(12))
                    sb.Append(vbTab & .KField(13))

                    imgBorrar = "images/borrar.png"

                    sb.Append(vbTab & imgBorrar)
                    sb.Append(vbCr)


                    .MoveNext(True)
                End While

            End With
            LeerCuentasBancarias = sb.ToString

        Catch ex As Exception

            LeerCuentasBancarias = "ERROR"

        Finally

            nscuentabancaria.CloseDB()


        End Try


    End Function
    ''' <summary>
    ''' Deletes every EFECT record whose due date and portfolio fall inside the given ranges.
    ''' Parametros holds the from date, to date, from portfolio and to portfolio, split by "|". Each
    ''' portfolio value must have at least two characters, or Substring raises before the Try.
    ''' </summary>
    Public Function AnularCartera(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim nsefecto As New NSFile("", "", False)

        Dim words() As String = Split(Parametros, "|")
        Dim Desde As String = words(0)
        Dim Hasta As String = words(1)
        Dim carteradesde As String = words(2).Substring(0, 2)
        Dim carterahasta As String = words(3).Substring(0, 2)

        Desde = Desde.Trim
        Hasta = Hasta.Trim
        ' The values are pasted into the filter text, so only digits and date separators are
        ' allowed; this stops them from adding other conditions to the filter. A blank or
        ' non-numeric value returns "ERROR" before the table is opened.
        If Not EsValorFiltro(Desde, "/-.") OrElse Not EsValorFiltro(Hasta, "/-.") _
            OrElse Not EsValorFiltro(carteradesde, "") OrElse Not EsValorFiltro(carterahasta, "") Then
            AnularCartera = "ERROR"
            Exit Function
        End If

        Try
            With nsefecto

                .OpenFile(Datosdir & "efect" & Main1.GetComun(EmpresaCn, Datosdir) & ".nsd", System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                .Filter("FECHA VENCIMIENTO >=" & Desde & " and FECHA VENCIMIENTO <= " & Hasta & " and CARTERA/BANCO >=" & carteradesde & " and CARTERA/BANCO <=" & carterahasta)

                .MoveFirst()
                ' Delete is called only when the filter matched at least one record; an empty
                ' match still returns "OK".
                If .RecordCount <> 0 Then
                    .Delete(-1)
                End If

            End With
            AnularCartera = "OK"

        Catch ex As Exception

            AnularCartera = "ERROR"
        Finally

            nsefecto.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Returns true only when the text is non-empty and every character is a digit or one of
    ''' Separadores. For example, "31/12/24" with "/-." passes, while "01 " and "" fail.
    ''' </summary>
    Private Function EsValorFiltro(ByVal Valor As String, ByVal Separadores As String) As Boolean
        If String.IsNullOrEmpty(Valor) Then Return False
        For Each c As Char In Valor
            If Not (c >= "0"c AndAlso c <= "9"c) AndAlso Separadores.IndexOf(c) < 0 Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Deletes the EFECT record at the given bookmark. Bookmark 0 deletes nothing and still returns
    ''' "OK"; text that is not a number raises from CInt outside the Try.
    ''' </summary>
    Public Function BorrarRegistroCartera(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim sb As New System.Text.StringBuilder

        Dim lineaseleccionada As Integer = CInt(Parametros)

        Dim nsdatos As New NSFile("", "", False)

        Try
            AlriRia.MainMenu.SharedSubs.OpenTable(nsdatos, Datosdir + EmpresaCn, "Efect", Datosdir)
            With nsdatos
                If lineaseleccionada <> 0 Then
                    .BookMark = lineaseleccionada
                    .Delete(.BookMark)

                End If
            End With
            BorrarRegistroCartera = "OK"

        Catch ex As Exception

            BorrarRegistroCartera = "ERROR"
        Finally

            nsdatos.CloseDB()


        End Try

    End Function
    ''' <summary>
    ''' Returns every field of the EFECT record at the given bookmark, trimmed and each followed by
    ''' "|". Bookmark 0 or an error gives "".
    ''' </summary>
    Public Function LeerRegistroCartera(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String

        Dim sb As New System.Text.StringBuilder

        Dim lineaseleccionada As Integer = CInt(Parametros)

        Dim nsdatos As New NSFile("", "", False)

        Dim indice As Integer


        Try
            AlriRia.MainMenu.SharedSubs.OpenTable(nsdatos, Datosdir & EmpresaCn, "Efect", Datosdir)
            With nsdatos
                If lineaseleccionada <> 0 Then
                    .BookMark = lineaseleccionada
                    For indice = 1 To .FieldCount

                        sb.Append(Trim(.Fields(indice)) & "|")
                    Next
                End If
            End With

            LeerRegistroCartera = sb.ToString

        Catch ex As Exception

            LeerRegistroCartera = ""
        Finally

            nsdatos.CloseDB()


        End Try

    End Function
    ''' <summary>
    ''' Returns "fiscal data|bank account" for a ledger account, or "" when the account is not in
    ''' PLANC. Company data from the DATOS table is replaced by the global DATGL00 record for the
    ''' same NIF when that record has fiscal data.
    ''' </summary>
    Public Function LeerVencimientosCartera(ByVal Cuenta As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Globaldatadir As String) As String
        Dim nsPLANCPROPIOS As New NSFile("", "", False)
        Dim nsDATOSCLIENTES As New NSFile("", "", False)
        Dim nsDATOSGLOBAL As New NSFile("", "", False)
        Dim NSDATOSFISCALES As String = ""
        Dim CCCliente As String = ""
        Try

            AlriRia.MainMenu.SharedSubs.OpenTable(nsPLANCPROPIOS, Datosdir + EmpresaCn, "PLANC", Datosdir)

            With nsPLANCPROPIOS
                .Index = 1
                ' A bookmark of 0 after SeekKey means the account was not found, and the Finally
                ' still closes the table.
                .SeekKey(Cuenta, NSFile.SeekEnum.adseekfirsteq)
                If .BookMark = 0 Then
                    LeerVencimientosCartera = ""

                    Exit Function

                End If
            End With

            AlriRia.MainMenu.SharedSubs.OpenTable(nsDATOSCLIENTES, Datosdir + EmpresaCn, "DATOS", Datosdir)
            With nsDATOSCLIENTES
                .Index = 1
                .SeekKey(Cuenta, NSFile.SeekEnum.adseekfirsteq)
                'declaramos las variables

                Dim CNif As String = nsPLANCPROPIOS.KField(14).Trim

                If .BookMark > 0 Then
                    If .KField(1).Trim = Cuenta.Trim Then
                        If CNif = "" Then CNif = .KField(3).Trim
                        NSDATOSFISCALES = .KField(16).Trim
                        CCCliente = .KField(17).Trim
                    End If


                End If

                If Globaldatadir <> "" Then

                    If CNif <> "" Then


                        nsDATOSGLOBAL.OpenFile(Globaldatadir + "DATGL00.NSD", System.Reflection.Assembly.GetExecutingAssembly)
                        nsDATOSGLOBAL.Index = 1
                        nsDATOSGLOBAL.SeekKey(CNif, NSFile.SeekEnum.adseekfirsteq)

                        ' The global record must match the NIF exactly. Its fiscal data wins only
                        ' when non-empty, and its account falls back to the company-level one; for
                        ' example, a blank global field 17 returns the global fiscal data with the
                        ' DATOS account.
                        If nsDATOSGLOBAL.BookMark > 0 Then

                            'Declaramos las variables 

                            If nsDATOSGLOBAL.KField(3).Trim = CNif Then


                                Dim _CCCliente As String = (nsDATOSGLOBAL.KField(17).Trim)
                                If _CCCliente = "" Then _CCCliente = CCCliente 'Leemos la C.C del cliente
                                Dim _DatosFiscales As String = (nsDATOSGLOBAL.KField(16).Trim)


                                'Ninguno de los datos está vacío
                                If _DatosFiscales <> "" Then

                                    LeerVencimientosCartera = _DatosFiscales & "|" & _CCCliente
                                    Exit Function

                                End If

                            End If

                        End If


                    End If


                End If

            End With
            LeerVencimientosCartera = NSDATOSFISCALES & "|" & CCCliente


        Catch ex As Exception
            LeerVencimientosCartera = ""

        Finally

            nsPLANCPROPIOS.CloseDB()
            nsDATOSCLIENTES.CloseDB()
            nsDATOSGLOBAL.CloseDB()


        End Try

    End Function
    ''' <summary>
    ''' Adds or edits an EFECT record from the "|" fields of Parametros. When editing, field 0 is
    ''' the bookmark, so each value sits one position later than when adding. The portfolio keeps
    ''' only its first two characters, and field 8 gets "/" and the configured year appended, so
    ''' "15/03" becomes day/month/year. New records start with an empty field 7.
    ''' </summary>
    Public Function GrabarCartera(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Modificando As Boolean) As String


        Dim words() As String = Split(Parametros, "|")
        Dim nsEfect As New NSFile("", "", False)


        Try
            AlriRia.MainMenu.SharedSubs.OpenTable(nsEfect, Datosdir & EmpresaCn, "Efect", Datosdir)
            If Modificando Then
                nsEfect.BookMark = CInt(words(0))
                With nsEfect
                    .Edit()
                    .KField(1) = words(1)
                    .KField(2) = words(2)
                    .KField(3) = words(3)
                    .KField(5) = Mid(words(4), 1, 2)
                    .KField(4) = words(5)
                    .KField(6) = words(6)
                    .KField(7) = words(7)
                    .KField(8) = words(8) & "/" & Main1.GetTotal("AÑO", Datosdir, EmpresaCn)
                    .KField(9) = words(9)
                    .Update()
                End With
            Else

                With nsEfect
                    .AddNew()
                    .KField(1) = words(0)
                    .KField(2) = words(1)
                    .KField(3) = words(2)
                    .KField(5) = Mid(words(3), 1, 2)
                    .KField(4) = words(4)
                    .KField(6) = words(5)
                    .KField(7) = ""
                    .KField(8) = words(6) & "/" & Main1.GetTotal("AÑO", Datosdir, EmpresaCn)
                    .KField(9) = words(7)
                    .Update()
                End With

            End If

            GrabarCartera = "OK"

        Catch ex As Exception
            GrabarCartera = "ERROR"
        Finally

            nsEfect.CloseDB()

        End Try

    End Function
    ''' <summary>
    ''' Prints the portfolio through NSMenus.Present, either one row per bill or, when value 11 is
    ''' "1", one total per account plus a grand total. The filter is built from the menu values: due
    ''' dates, accounts or a payable/receivable range, portfolio range and mark.
    ''' </summary>
    Public Function ImprimirCartera(ByVal m As Menu, ByVal Datosdir As String, ByVal Configdir As String) As String
        Dim EMPRESA As String = m.Empresa
        Dim desdecuenta As String = m.GetValue(0)
        Dim hastacuenta As String = m.GetValue(1)
        Dim Desdefecha As String = m.GetValue(2)
        Dim Hastafecha As String = m.GetValue(3)
        ' Portfolio values must have at least two characters or Substring raises; this happens
        ' outside the Try.
        Dim DesdeCartera As String = m.GetValue(4).Substring(0, 2)
        Dim HastaCartera As String = m.GetValue(5).Substring(0, 2)

        Dim FiltroTotal As String = m.GetValue(6)
        Dim filtroPago As String = m.GetValue(7)
        Dim FiltroFechacontable As String = m.GetValue(8)

        Dim MarcaEfectos As String = m.GetValue(9)
        Dim Listadoindividual As String = m.GetValue(11)
        Dim Buffer As New Text.StringBuilder

        Dim NSVarios0 As New NSFile("", "", False)
        Dim NSefectos As New NSFile("", "", False)

        Dim nsefectos2 As NSFile


        Dim Listadosx As String
        Dim FiltroAcum As String = ""

        Dim ListadoPago As String = m.GetValue(10)

        Dim Ffiltro As String

        If MarcaEfectos.ToUpper = "TODOS" Then
            MarcaEfectos = ""

        ElseIf MarcaEfectos.ToUpper <> "SÓLO PENDIENTES" Then
            MarcaEfectos = Mid(MarcaEfectos, 1, 1)


        End If
        ' "PAGO" limits accounts to the 10-digit range 4000000000 to 4199999999 and "COBRO" to
        ' 4300000000 and above. Either choice replaces the account range given in the menu.
        If InStr(1, filtroPago.ToUpper, "PAGO") Then
            FiltroAcum = "AND CUENTA >= 4000000000 AND CUENTA <= 4199999999"


        ElseIf InStr(1, filtroPago.ToUpper, "COBRO") Then

            FiltroAcum = "AND CUENTA >= 4300000000"

        Else
            FiltroAcum = ""


        End If

        Ffiltro = ""

        ' When no start date is given, the end date is replaced as well, even if one was entered.
        If Desdefecha.Trim = "" Then
            Desdefecha = "01/01/01"
            ' The last date the tables hold (two-digit years below 60 are 20xx).
            Hastafecha = "31/12/59"
        End If

        Ffiltro = ("FECHA VENCIMIENTO >=" & Desdefecha & " AND " & "FECHA VENCIMIENTO <=" & Hastafecha)

        If FiltroAcum.Trim <> "" Then
            Ffiltro = Ffiltro & " " & FiltroAcum
        Else
            ' The range 0 to 99 means all accounts; equal bounds give an equality test, so 430 to
            ' 430 adds "cuenta = 430".
            If Not (Val(desdecuenta) = 0 And Val(hastacuenta) = 99) Then
                If Val(desdecuenta) = Val(hastacuenta) Then
                    Ffiltro = Ffiltro & " and cuenta = " & desdecuenta
                Else
                    Ffiltro = Ffiltro & " and cuenta >= " & desdecuenta & " and cuenta <=" & hastacuenta

                End If

            End If
        End If
        ' The portfolio range 01 to 99 means all portfolios and adds no condition.
        If Not (Val(DesdeCartera) = 1 And Val(HastaCartera) = 99) Then
            If Trim(DesdeCartera) <> "" And Trim(HastaCartera) <> "" Then
                Ffiltro = Ffiltro & " and CARTERA/BANCO >= " & DesdeCartera & " and CARTERA/BANCO <=" & HastaCartera

            End If

        End If

        If MarcaEfectos.Trim <> "" Then
            If MarcaEfectos.Trim.ToUpper <> "SÓLO PENDIENTES" Then
                If MarcaEfectos.Trim.ToUpper <> "TODOS" Then
                    Ffiltro = Ffiltro & " AND MARCA PARA MODIFICACION=" & MarcaEfectos
                End If

            End If
        End If
        Try


            NSefectos.OpenFile(Datosdir & "efect" & Main1.GetComun(EMPRESA, Datosdir) & ".nsd", System.Reflection.Assembly.GetExecutingAssembly)
            NSefectos.MoveFirst()


            If Ffiltro.Trim <> "" Then
                NSefectos.Filter(Ffiltro)
                NSefectos.MoveFirst()
            End If

            ' Any non-empty value sorts by account, so bills of the same account come together
            ' before the per-account totals are built.
            If Listadoindividual <> "" Then
                NSefectos.Sort("CUENTA")
                NSefectos.MoveFirst()
            End If

            Dim CuentaAnterior As String = ""
            Dim TituloCuenta As String = ""
            Dim ImporteCuenta As Double = 0
            Dim TotalCartera As Double = 0
            ' The first record seeds the current account, so the first bill is added to it rather
            ' than closing an empty group.
            CuentaAnterior = Trim(NSefectos.KField(2))
            TituloCuenta = Trim(NSefectos.KField(3))
            While NSefectos.Eof = False
                'Imprimimos el total
                If Listadoindividual = "1" Then
                    ' When the account changes, the previous account's total is written and the
                    ' new account starts with this bill's amount. For example, bills A 10, A 5 and
                    ' B 7 give A 15, then B 7, then TOTAL 22.
                    If CuentaAnterior <> "" And Trim(CuentaAnterior) <> Trim(NSefectos.KField(2)) Then
                        'Rompemos y lanzamos la linea de la fecha anterior
                        Buffer.Append(Trim(CuentaAnterior) & vbTab & TituloCuenta & vbTab & Str(Main1.RoundD(ImporteCuenta, 2)) & vbCr)

                        TotalCartera = TotalCartera + ImporteCuenta
                        ImporteCuenta = Main1.RoundD(CDbl(NSefectos.KField(6)), 2)
                        CuentaAnterior = Trim(NSefectos.KField(2))
                        TituloCuenta = Trim(NSefectos.KField(3))

                    Else
                        ImporteCuenta = ImporteCuenta + Main1.RoundD(CDbl(NSefectos.KField(6)), 2)


                    End If
                Else
                    Buffer.Append(NSefectos.KField(1) & vbTab & NSefectos.KField(2) & vbTab & NSefectos.KField(3) & vbTab & NSefectos.KField(5) & vbTab & NSefectos.KField(4) & vbTab & NSefectos.KField(6) & vbTab & NSefectos.KField(7) & vbTab & NSefectos.KField(8) & vbTab & NSefectos.KField(9) & vbCr)
                End If


                NSefectos.MoveNext(True)
            End While

            ' The layout string is passed to Present with the column headings. ListadoPago "3"
            ' changes its second value, and the grouped listing uses a three-value layout.
            Listadosx = "5,20,0,8,0,3,0,5,8"
            If ListadoPago = "3" Then

                Listadosx = "5,0,0,8,0,3,0,5,8"


            End If
            ' The last account's total is written after the loop, because no change of account
            ' follows it.
            If Listadoindividual = "1" Then
                If CuentaAnterior <> "" Then
                    Buffer.Append(Trim(CuentaAnterior) & vbTab & TituloCuenta & vbTab & Str(Main1.RoundD(ImporteCuenta, 2)) & vbCr)
                    TotalCartera = TotalCartera + ImporteCuenta
                End If
                Buffer.Append(vbTab & "TOTAL" & vbTab & Str(Main1.RoundD(TotalCartera, 2)) & vbCr)
                Listadosx = "20,0,3"
                If ListadoPago = "3" Then
                    Listadosx = "0,0,3"
                End If

                ImprimirCartera = NSMenus.Present("Imprimir Cartera", EMPRESA, "Periodo: " & Desdefecha & " a " & Hastafecha, "Cuenta,Título,Importe", Buffer.ToString, Listadosx, Configdir, "000000", ListadoPago, "00")

            Else
                ImprimirCartera = NSMenus.Present("Imprimir Cartera", EMPRESA, "Periodo: " & Desdefecha & " a " & Hastafecha, "Fecha Vto,Cuenta,Título,Cartera,Notas,Importe,Marca,Fecha Contable,Asiento", Buffer.ToString, Listadosx, Configdir, "000000", ListadoPago, "00")

            End If


        Catch ex As Exception
            ImprimirCartera = "ERROR"

        Finally
            NSefectos.CloseDB()


        End Try

    End Function
    ''' <summary>
    ''' Returns the EFECT rows that match the "|" filter values in Parametros: due dates, accounts,
    ''' portfolios, accounting dates, mark and payable/receivable, in the same way as
    ''' ImprimirCartera. More than ten fields gives plain rows of nine fields; otherwise each row
    ''' starts with the bookmark and ends with "0" and an image path. Any error returns "".
    ''' </summary>
    Public Function ShowCartera(ByVal Parametros As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String


        Dim words() As String = Split(Parametros, "|")
        Dim desdefecha As String = words(0)
        Dim Hastafecha As String = words(1)
        Dim desdecuenta As String = words(2)
        Dim hastacuenta As String = words(3)
        Dim DesdeCartera As String = words(4)
        Dim HastaCartera As String = words(5)
        Dim desdeFechacontable As String = words(6)
        Dim HastafechaContable As String = words(7)
        Dim filtroestado As String = words(8)
        Dim filtropago As String = words(9)

        Dim buffer As New System.Text.StringBuilder
        Dim NSvarios0 As New NSFile("", "", False)
        Dim nsEfect As New NSFile("", "", False)

        Dim Filtroacumulado As String
        Dim NSvarios1 As NSFile

        Dim Ilinea As Long

        Dim ImagenBorrar As String = "images/BT2/Rubber.png"
        Try


            If filtroestado.ToUpper = "TODOS" Then
                filtroestado = ""


            ElseIf filtroestado.ToUpper <> "SÓLO PENDIENTES" Then
                filtroestado = Mid(filtroestado, 1, 1)

            End If
            If InStr(1, filtropago.ToUpper, "PAGO") Then
                filtropago = "AND CUENTA >= 4000000000 AND CUENTA <= 4199999999"


            ElseIf InStr(1, filtropago.ToUpper, "COBRO") Then

                filtropago = "AND CUENTA >= 4300000000"

            Else
                filtropago = ""

            End If
            Dim desc As String


            Dim FiltroAcum As String = ""

            If desdefecha.Trim = "" Then
                desdefecha = "01/01/01"
                ' The last date the tables hold (two-digit years below 60 are 20xx).
                Hastafecha = "31/12/59"
            End If
            FiltroAcum = ("FECHA VENCIMIENTO >=" & desdefecha & " AND " & "FECHA VENCIMIENTO <=" & Hastafecha)

            If filtropago.Trim <> "" Then
                FiltroAcum = FiltroAcum & " " & filtropago
            Else
                If Not (Val(desdecuenta) = 0 And Val(hastacuenta) = 99) Then
                    If Val(desdecuenta) = Val(hastacuenta) Then
                        FiltroAcum = FiltroAcum & " and cuenta = " & desdecuenta
                    Else
                        FiltroAcum = FiltroAcum & " and cuenta >= " & desdecuenta & " and cuenta <=" & hastacuenta

                    End If

                End If
            End If
            If Not (Val(DesdeCartera) = 1 And Val(HastaCartera) = 99) Then
                If Trim(DesdeCartera) <> "" And Trim(HastaCartera) <> "" Then
                    FiltroAcum = FiltroAcum & " and CARTERA/BANCO >= " & DesdeCartera & " and CARTERA/BANCO <=" & HastaCartera

                End If

            End If

            ' An empty accounting-date start also replaces the end of the range, so all accounting
            ' dates pass.
            If desdeFechacontable = "" Then
                desdeFechacontable = " 01/01/01"
                HastafechaContable = "31/12/59"
            End If

            FiltroAcum = FiltroAcum & " and FECHA CONTABLE >=" & desdeFechacontable & " AND " & "FECHA CONTABLE <=" & HastafechaContable
            If filtroestado.Trim <> "" Then
                If filtroestado.Trim.ToUpper <> "SÓLO PENDIENTES" Then
                    If filtroestado.Trim.ToUpper <> "TODOS" Then
                        FiltroAcum = FiltroAcum & " AND MARCA PARA MODIFICACION=" & filtroestado
                    End If

                End If
            End If
            Dim Mostrartodos As Boolean
            ' Any eleventh field, whatever its value, switches to the plain rows without a
            ' bookmark.
            If words.Count > 10 Then
                Mostrartodos = True
            End If

            'Cargamos el primer registro.
            AlriRia.MainMenu.SharedSubs.OpenTable(nsEfect, Datosdir & EmpresaCn, "Efect", Datosdir)

            If FiltroAcum.Trim <> "" Then
                nsEfect.Filter(FiltroAcum)

                nsEfect.MoveFirst()

            End If

            Dim CuentaAnterior As String = Trim(nsEfect.KField(2))
            Dim TituloCuenta As String = Trim(nsEfect.KField(3))
            While nsEfect.Eof = False

                ' The bookmark leads each row so the caller can pass it back to
                ' LeerRegistroCartera, BorrarRegistroCartera or GrabarCartera.
                Ilinea = nsEfect.BookMark
                If Mostrartodos Then
                    buffer.Append(nsEfect.KField(1) & vbTab & nsEfect.KField(2) & vbTab & nsEfect.KField(3) & vbTab & nsEfect.KField(5) & vbTab & nsEfect.KField(4) & vbTab & nsEfect.KField(6) & vbTab & nsEfect.KField(7) & vbTab & nsEfect.KField(8) & vbTab & nsEfect.KField(9) & vbCr)
                Else
                    buffer.Append(Ilinea & vbTab _
                                  & nsEfect.KField(1) & vbTab _
                                  & nsEfect.KField(2) & vbTab _
                                  & nsEfect.KField(3) & vbTab _
                                  & nsEfect.KField(5) & vbTab _
                                  & nsEfect.KField(4) & vbTab _
                                  & nsEfect.KField(6) & vbTab _
                                  & nsEfect.KField(7) & vbTab _
                                  & nsEfect.KField(8) & vbTab _
                                  & nsEfect.KField(9) & vbTab _
                                  & "0" & vbTab _
                                  & ImagenBorrar & vbCr)

                End If
                nsEfect.MoveNext(True)
            End While
            ShowCartera = buffer.ToString
            ' Exit Function keeps the list, and the Finally still closes the table. An exception
            ' is swallowed, so execution falls through to the empty result below.
            Exit Function

        Catch ex As Exception

        Finally

            nsEfect.CloseDB()


        End Try

        ShowCartera = ""

    End Function
    ''' <summary>
    ''' Despite the name, the result is Base64 of the UTF-16 little-endian bytes, not hexadecimal;
    ''' "A" becomes the bytes 41 00 and then "QQA=".
    ''' </summary>
    Public Function ConvertStringBytehexadecimal(ByVal InfoPDF As String) As String

        Dim PDFinfo = Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(InfoPDF))
        ConvertStringBytehexadecimal = PDFinfo
    End Function
    ''' <summary>
    ''' Reverses ConvertStringBytehexadecimal. Input that is not valid Base64 returns "ERROR: "
    ''' followed by the full exception text instead of raising.
    ''' </summary>
    Public Function StringFromHexadecimal(ByVal HexString As String) As String
        Try
            Dim bytes() As Byte = Convert.FromBase64String(HexString)
            StringFromHexadecimal = System.Text.Encoding.Unicode.GetString(bytes)
        Catch ex As Exception
            StringFromHexadecimal = String.Concat("ERROR: ", ex.ToString())
        End Try

    End Function

End Module
