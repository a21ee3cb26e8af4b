' Stand-in for the SEPA library that 001 WsCartera.vb (DOQ19XMLSEPA) calls; no package of it is
' served. It holds only the members WsCartera uses: the creditor's data and the debits are set, and
' ToXML writes them as a SEPA Core direct-debit order, an ISO 20022 pain.008.001.02 document.
' SepaUtil computes IBAN check digits (ISO 13616, mod 97) and gives the BIC of a Spanish bank code.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Public Enum LclInstrm
    CORE
End Enum

Public Enum SeqTp
    ''' <summary>The first debit of a mandate (FRST).</summary>
    DeudaPrimera
    ''' <summary>A later debit of the same mandate (RCUR).</summary>
    DeudaRecurrente
End Enum

''' <summary>The creditor, who starts the order.</summary>
Public Class Emisor
    Public Property Siglas As String
    Public Property NIF_delQueIniciaTransaccion As String
    Public Property Nombre_delQueIniciaTransaccion As String
    ''' <summary>The creditor's SEPA identifier.</summary>
    Public Property NIF As String
    Public Property Nombre As String
    Public Property IBAN As String
    Public Property Bic As String
    Public Property InstrumentoLocal As LclInstrm
End Class

Public Class Opcional
    ''' <summary>The order's number, part of its message identifier.</summary>
    Public Property ContadorDocumento As Integer
End Class

''' <summary>One debit to a debtor.</summary>
Public Class Detalles
    Public Property Nombre As String
    Public Property IBAN As String
    Public Property Bic As String
    Public Property Mandato_MndtId As String
    ''' <summary>yyyy-MM-dd</summary>
    Public Property FechaFirmaMandato As String
    Public Property TipoTransaccion As SeqTp
    ''' <summary>yyyy-MM-dd</summary>
    Public Property FechaCobro As String
    Public Property Importe As Double
    Public Property Informacion_libre As String
End Class

Public Class SepaPagos
    Private Shared ReadOnly Ns As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.008.001.02"
    Public ReadOnly Property Emisor As New Emisor
    Public ReadOnly Property Opcional As New Opcional
    Private ReadOnly Lista As New List(Of Detalles)

    Public Sub AñadirDetalle(detalle As Detalles)
        Lista.Add(detalle)
    End Sub

    ''' <summary>The order as XML, one payment block for each collection date and sequence type;
    ''' "" when no debit was added.</summary>
    Public Function ToXML() As String
        If Lista.Count = 0 Then Return ""
        Dim msgId = Emisor.Siglas & Now.ToString("yyyyMMddHHmmss") & Opcional.ContadorDocumento.ToString("000000")
        Dim bloques = Lista.GroupBy(Function(d) (d.FechaCobro, d.TipoTransaccion)).ToList()
        Dim doc As New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
            E("Document", E("CstmrDrctDbtInitn",
                E("GrpHdr", E("MsgId", msgId), E("CreDtTm", Now.ToString("yyyy-MM-ddTHH:mm:ss")),
                    E("NbOfTxs", Lista.Count), E("CtrlSum", Importe(Lista.Sum(Function(d) d.Importe))),
                    E("InitgPty", E("Nm", Emisor.Nombre_delQueIniciaTransaccion),
                        E("Id", E("OrgId", E("Othr", E("Id", Emisor.NIF_delQueIniciaTransaccion)))))),
                bloques.Select(Function(b, i) E("PmtInf", E("PmtInfId", msgId & "-" & (i + 1)), E("PmtMtd", "DD"),
                    E("NbOfTxs", b.Count()), E("CtrlSum", Importe(b.Sum(Function(d) d.Importe))),
                    E("PmtTpInf", E("SvcLvl", E("Cd", "SEPA")), E("LclInstrm", E("Cd", Emisor.InstrumentoLocal.ToString())),
                        E("SeqTp", If(b.Key.TipoTransaccion = SeqTp.DeudaPrimera, "FRST", "RCUR"))),
                    E("ReqdColltnDt", b.Key.FechaCobro),
                    E("Cdtr", E("Nm", Emisor.Nombre)),
                    E("CdtrAcct", E("Id", E("IBAN", Emisor.IBAN))),
                    E("CdtrAgt", E("FinInstnId", E("BIC", Emisor.Bic))),
                    E("ChrgBr", "SLEV"),
                    E("CdtrSchmeId", E("Id", E("PrvtId", E("Othr", E("Id", Emisor.NIF), E("SchmeNm", E("Prtry", "SEPA")))))),
                    b.Select(Function(d) E("DrctDbtTxInf",
                        E("PmtId", E("EndToEndId", d.Informacion_libre)),
                        New XElement(Ns + "InstdAmt", New XAttribute("Ccy", "EUR"), Importe(d.Importe)),
                        E("DrctDbtTx", E("MndtRltdInf", E("MndtId", d.Mandato_MndtId), E("DtOfSgntr", d.FechaFirmaMandato))),
                        E("DbtrAgt", E("FinInstnId", E("BIC", d.Bic))),
                        E("Dbtr", E("Nm", d.Nombre)),
                        E("DbtrAcct", E("Id", E("IBAN", d.IBAN))),
                        E("RmtInf", E("Ustrd", d.Informacion_libre)))))))))
        Return doc.Declaration.ToString() & vbCrLf & doc.ToString()
    End Function

    Private Shared Function E(name As String, ParamArray content() As Object) As XElement
        Return New XElement(Ns + name, content)
    End Function

    Private Shared Function Importe(valor As Double) As String
        Return valor.ToString("0.00", CultureInfo.InvariantCulture)
    End Function
End Class

Public Class SepaUtil
    ''' <summary>The BIC of some Spanish banks, by bank code (the account's first four digits).</summary>
    Private Shared ReadOnly Bics As New Dictionary(Of String, String) From {
        {"0019", "DEUTESBBXXX"}, {"0030", "ESPCESMMXXX"}, {"0049", "BSCHESMMXXX"}, {"0061", "BMARES2MXXX"},
        {"0065", "BARCESMMXXX"}, {"0073", "OPENESMMXXX"}, {"0075", "POPUESMMXXX"}, {"0081", "BSABESBBXXX"},
        {"0128", "BKBKESMMXXX"}, {"0182", "BBVAESMMXXX"}, {"0186", "BFIVESBBXXX"}, {"0216", "POHIESMMXXX"},
        {"0238", "PSTRESMMXXX"}, {"0239", "EVOBESMMXXX"}, {"0487", "GBMNESMMXXX"}, {"1465", "INGDESMMXXX"},
        {"1491", "TRIOESMMXXX"}, {"2038", "CAHMESMMXXX"}, {"2048", "CECAESMM048"}, {"2080", "CAGLESMMXXX"},
        {"2085", "CAZRES2ZXXX"}, {"2095", "BASKES2BXXX"}, {"2100", "CAIXESBBXXX"}, {"2103", "UCJAES2MXXX"},
        {"3025", "CDENESBBXXX"}, {"3035", "CLPEES2MXXX"}, {"3058", "CCRIES2AXXX"}}

    ''' <summary>The whole IBAN of an account: country, check digits and account.</summary>
    Public Function CCCtoIBAN(cuenta As String, pais As String) As String
        Dim inicio = CalculaIBAN(cuenta, pais)
        Return If(inicio = "", "", inicio & cuenta)
    End Function

    ''' <summary>The country and the two check digits that go before the account in its IBAN; ""
    ''' where the account is empty or holds other than letters and digits.</summary>
    Public Function CalculaIBAN(cuenta As String, pais As String) As String
        If Not Regex.IsMatch(cuenta & pais, "^[0-9A-Za-z]+$") OrElse cuenta = "" Then Return ""
        ' The account, then the country and "00", letters as 10 to 35, taken mod 97.
        Dim resto = 0
        For Each c In (cuenta & pais & "00").ToUpperInvariant()
            For Each digito In If(Char.IsDigit(c), c.ToString(), (AscW(c) - 55).ToString())
                resto = (resto * 10 + AscW(digito) - 48) Mod 97
            Next
        Next
        Return pais & (98 - resto).ToString("00")
    End Function

    ''' <summary>The BIC of the account's bank, "" for a bank code it does not know.</summary>
    Public Function CodigoBic_SWIFT(cuenta As String) As String
        Dim bic As String = Nothing
        Return If(Bics.TryGetValue(Left(cuenta, 4), bic), bic, "")
    End Function
End Class
