Imports System.Data.DataTable
Imports Newtonsoft.Json
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Serialization
Imports AlriRia.CNExcel
Imports AlriRia.Main1
Imports Newtonsoft
Imports System.Web.UI.WebControls
Imports NSFileControl4
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Web.UI
Partial Public Class CNSII
    ''' <summary>
    ''' Routes text requests to the issued-invoice and tax-book operations, choosing the operation
    ''' from the first five characters of the request, and returns one result string. Fields after
    ''' the code are usually separated by "|", and most replies use "|" between values. Cases
    ''' "00001" and "00002" choose a journal type from MASDEUNREGIMEN and EsIVA before reading the
    ''' tax book. Case "00001" then fills ELLIBROEMITIDAS and returns it as JSON. The public fields
    ''' hold company, folder and option state, which the dispatcher expects to be set before it is
    ''' called.
    ''' </summary>
    Dim Tabledir As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
    ''' <summary>
    ''' Case "00001" counts this collection and serializes it to JSON after CrearColEmitidas runs.
    ''' </summary>
    Public ELLIBROEMITIDAS As New Collection
    ''' <summary>
    ''' Case "00001" sets this to Nothing once the issued book has been built, so it does not stay
    ''' in memory afterwards.
    ''' </summary>
    Public ELLIBROIVAIGIC As New Collection
    Public ELLIBROEMITIDASAGENERAR As New Object
    Public DatosDir As String
    Public CantidadFacturasEmitidas As String
    Public CantidadFacturasRecibidas As String
    Public CarpetaEmpresaAñoAnterior As String
    ''' <summary>
    ''' A VB upper bound of 300 gives 301 slots, indexes 0 to 300, and the same holds for the other
    ''' fixed arrays here.
    ''' </summary>
    Public ClavesOpTiposIVAIGIC(300) As String
    Public ClavesOp2TiposIVAIGIC(300) As String
    Public ConfigDir As String
    Public ComunEmpresaAñoAnterior As String
    Public CuentasClientesContado As String
    Public CuentasSoportado As String
    Public CuentasRepercutido As String
    Public Empresa As String
    Public EmpresaAñoAnterior As String
    Public EmitidasAvisos As Integer
    Public EmitidasErrores As Integer
    Public ErrHoja As String
    Public ERRData As String
    Public ErrRow As Integer
    Public errCol As Integer
    Public GlobalDataDir As String
    Public IDU As Integer
    Public InformeErrores As Integer
    Public MaxLines As Integer
    Public MVersionSII As String = ""
    Public NumRegistroAutorizacionFacturacion As String
    Public NifEmisor As String
    Public NombreEmisor As String
    Public NIFRepresentante As String
    Public Rutafichero As String
    Public RutaTablas As String
    Public SiiTipoComunicacion As String
    ''' <summary>
    ''' This is the root folder for the XML listing and reading in cases "00010" and "00011". A path
    ''' is only read when it resolves inside this folder.
    ''' </summary>
    Public SIIXMLDir As String
    Public User As String
    Public USerID As String
    Public VBADir As String
    Public VERCOLUMNEXTRAEMITIDAS As Integer
    Public ElRegimenImpositivo As Long
    Public ESTADOPRESENTABLE As Long
    Public OPCIONIDEXPORTACION As Long
    Public AUTOMATICO As Boolean
    Public CRITERIODECAJA As Boolean
    Public EsIVA As Boolean
    Public ESTABLECIMIENTOPERMANENTE As Boolean
    Public EREBUAAOC As Boolean
    Public EROI As Boolean
    Public ERAV As Boolean
    Public EREAGP As Boolean
    Public EREGEIVA As Boolean
    Public EREGEIGIC As Boolean
    Public ERCC As Boolean
    Public ERECM As Boolean
    Public EREPEP As Boolean
    Public IncluirAsiento As Boolean
    Public LOCALIP As Boolean
    Public MASDEUNREGIMEN As Boolean
    Public PonerIdExportaciones As Boolean
    Public RECIBIDASFILTROPORASIENTO As Boolean
    Public RegPrevioGGEEoREDEME As Boolean
    Public Solofichero As Boolean
    Public Pais(100) As String  '* Paises
    Public Mundo(300) As String

    Public PRESENTAPORMES As Boolean


    ''' <summary>
    ''' Returns whatever INFO holds at the end. A branch that does not assign INFO therefore echoes
    ''' the request back, as "00018" and an unmatched "00014" option do.
    ''' </summary>
    Function CNSIISelectorFuncion(INFO As String) As String

        Select Case Left(INFO, 5)

            '**************************************
            Case "00001" '  *****
                '**************************************
                Dim TIPODIARIO As String = "RCFK"
                ' Dim Destinos(3) creates four elements, indexes 0 to 3. Each one starts as an
                ' empty builder so that LeerLibroImpuestos and CrearColEmitidas receive no Nothing
                ' entries.
                Dim Destinos(3) As StringBuilder

                Destinos(0) = New StringBuilder()
                Destinos(0).Append("")
                Destinos(1) = New StringBuilder()
                Destinos(1).Append("")
                Destinos(2) = New StringBuilder()
                Destinos(2).Append("")
                Destinos(3) = New StringBuilder()
                Destinos(3).Append("")

                ' With more than one regime, only one tax's journals are read: "RF" for IVA and
                ' "CK" otherwise. With a single regime, all four letters "RCFK" are passed.
                If MASDEUNREGIMEN Then
                    If EsIVA Then
                        TIPODIARIO = "RF"
                    Else
                        TIPODIARIO = "CK"
                    End If
                Else
                    TIPODIARIO = "RCFK"
                End If

                ' Mid(INFO, 6) keeps everything from the sixth character, so "00001|x" passes
                ' "|x". Any reply other than "OK" is returned to the caller unchanged.
                INFO = LeerLibroImpuestos(Mid(INFO, 6), TIPODIARIO, Destinos)

                If INFO = "OK" Then
                    GetTotal("EmpresaAñoAnterior", DatosDir, Empresa)
                    CrearColEmitidas(Destinos)

                    Dim Json As Object
                    ELLIBROIVAIGIC = Nothing
                    If ELLIBROEMITIDAS.Count > 0 Then
                        Json = Newtonsoft.Json.JsonConvert.SerializeObject(ELLIBROEMITIDAS, Newtonsoft.Json.Formatting.Indented)
                        ' The reply is the record count, a "|", then indented JSON, for example
                        ' "12|[...]".
                        INFO = ELLIBROEMITIDAS.Count & "|" & Json
                    Else
                        INFO = "MSG No hay datos que mostrar"
                    End If
                End If

                '**************************************
            Case "00002" '  *****
                '**************************************
                Dim TIPODIARIO As String = "SGTL"
                ' Unlike Destinos in case "00001", these four elements are not given builders
                ' here.
                Dim DestinoXML(3) As StringBuilder

                If MASDEUNREGIMEN Then
                    If EsIVA Then
                        TIPODIARIO = "SG"
                    Else
                        TIPODIARIO = "TL"
                    End If
                Else
                    TIPODIARIO = "SGTL"
                End If

                INFO = LeerLibroImpuestos(Mid(INFO, 6), TIPODIARIO, DestinoXML)

                '**************************************
            Case "00003" '  *****
                '**************************************
                INFO = GenerarEmitidas(Mid(INFO, 7))
                '**************************************
            Case "00004" '  *****
                '**************************************
                INFO = GrabarEmitidas(Mid(INFO, 7))

                '**************************************
            Case "00005" '  *****
                '**************************************
                INFO = LeerCorrectas(Mid(INFO, 6))
                '**************************************
            Case "00006" '  *****
                '**************************************
                INFO = ConsultarHisto(Mid(INFO, 6))
                '**************************************
            Case "00007" '  *****
                '**************************************
                INFO = LeerIncorrectas(Mid(INFO, 6))
                '**************************************
            Case "00008" '  *****
                '**************************************
                INFO = LeerAceptConErrores(Mid(INFO, 6))
                '**************************************
            Case "00009" '  *****
                '**************************************
                INFO = LeerTodas(Mid(INFO, 6))
                '**************************************
            Case "00010" '  *****
                '**************************************
                Dim DataField() As String = Split(INFO, "|")
                ' Only DataField(1) comes from the request. SIIXMLDir and the "*.xml" filter are
                ' fixed, so the listing covers XML files under the SII folder.
                INFO = GetFilesFromFolders(DataField(1), SIIXMLDir, 0, "NS.MenuAjax", "*.xml", False, "Gainsboro", "CNSII.aspx", "LeerXMLCarpetaSII", True, SIIXMLDir, "", "0")
                '**************************************
            Case "00011" '  *****
                '**************************************
                Dim DataField() As String = Split(INFO, "|")
                ' The containment check runs first because AndAlso short-circuits. A path outside
                ' SIIXMLDir is therefore never even tested for existence, and it gets the same
                ' "not found" reply as a missing file.
                If RutaDentroDeCarpeta(DataField(1), SIIXMLDir) AndAlso File.Exists(DataField(1)) Then
                    INFO = File.ReadAllText(DataField(1))
                Else
                    INFO = "ERROR: El archivo no fué encontrado"
                End If

                '**************************************
            Case "00012" '  *****
                '**************************************
                Dim DataFiel() As String = Split(INFO, "|")
                ' The request needs at least six fields after the code. Fewer fields make the
                ' index past the end of DataFiel throw.
                INFO = BorrarParaSubirComoA1(DataFiel(1), DataFiel(2), DataFiel(3), DataFiel(4), DataFiel(5), DataFiel(6))

                '**************************************
            Case "00013" '  *****
                '**************************************
                Dim DataFiel() As String = Split(INFO, "|")
                ' Val reads only a leading number, so "7abc" becomes 7 and non-numeric text
                ' becomes 0 before CInt.
                INFO = AnularFacturas(CInt(Val(DataFiel(1))), DataFiel(2))
                '**************************************
            Case "00014" '  *****
                '**************************************
                Dim Vole As String() = Split(INFO, "|")

                ' Option "0" saves cancelled issued invoices and option "1" returns an empty
                ' string. Any other option leaves INFO as the original request.
                Select Case Vole(1)
                    Case "0"
                        INFO = GrabarAnuladas("EMITIDAS", Vole(2), Vole(3))

                    Case "1"
                        INFO = ""
                End Select

                '**************************************
            Case "00015" '  *****
                '**************************************
                Dim voe() As String = Split(INFO, "|")
                ' voe(0) includes the five-character code, so the book name must directly follow
                ' the code, as in "00015EMITIDAS|...".
                If voe(0).EndsWith("EMITIDAS") Then
                    INFO = LeerAnuladas("EMITIDAS", voe(1))
                ElseIf voe(0).EndsWith("RECIBIDAS") Then
                    INFO = LeerAnuladas("RECIBIDAS", voe(1))
                Else
                    INFO = "ERROR: Libro de registro no preparado para su lectura"
                End If
                '**************************************
            Case "00016" '  *****
                '**************************************
                INFO = CuentasClientesContado
            Case "00017" '  *****
                '**************************************
                INFO = NIFRepresentante & "|" & NumRegistroAutorizacionFacturacion & "|"
                If IncluirAsiento Then
                    INFO &= "1|"
                Else
                    INFO &= "0|"
                End If

                If Solofichero Then
                    INFO &= "1|"
                Else
                    INFO &= "0|"
                End If
                If RegPrevioGGEEoREDEME Then
                    INFO &= "1"
                Else
                    INFO &= "0"
                End If

            Case "00018" '  *****
                '**************************************

                Dim Valores() As String = Split(INFO, "|")
                ' Today's short date and the current Empresa are stored together with the two
                ' request values. INFO is not reassigned, so the caller gets its own request back.
                WriteConfigSII(Valores(1), "", Valores(2), Now.ToShortDateString, Empresa)
            Case "00019" '  *****

                '**************************************
                INFO = EmitidasErrores & "|" & EmitidasAvisos & "|" & VERCOLUMNEXTRAEMITIDAS & "|" & CantidadFacturasEmitidas & "|"

                ' When ID export is on, a "1" flag is followed by three flags in which only one is
                ' "1". For example, OPCIONIDEXPORTACION = 1 gives "1|0|1|0|". A value outside 0 to
                ' 2 appends only "1|". When ID export is off, four zeros keep the field count
                ' fixed.
                If PonerIdExportaciones Then
                    INFO &= "1|"
                    Select Case OPCIONIDEXPORTACION
                        Case 0
                            INFO &= "1|0|0|"
                        Case 1
                            INFO &= "0|1|0|"
                        Case 2
                            INFO &= "0|0|1|"
                    End Select
                Else
                    INFO &= "0|0|0|0|"
                End If
                INFO &= CantidadFacturasRecibidas
                ' These two flags are always opposite, for example "|1|0" when received invoices
                ' are filtered by journal entry.
                If RECIBIDASFILTROPORASIENTO Then
                    INFO &= "|1|0"
                Else
                    INFO &= "|0|1"
                End If
                If PRESENTAPORMES Then
                    INFO &= "|1"
                Else
                    INFO &= "|0"
                End If

            Case Else
                ' An unmatched code is echoed inside the message, taken from the first five
                ' characters of the request.
                INFO = "CNSII Webservice: Opción " & Left(INFO, 5) & " en desarollo"
        End Select

        Return INFO

    End Function

    ''' <summary>
    ''' Returns True only when Ruta resolves to a location under Carpeta.
    ''' </summary>
    Private Function RutaDentroDeCarpeta(ByVal Ruta As String, ByVal Carpeta As String) As Boolean
        Try
            ' GetFullPath resolves ".." segments, so "SII\..\otro.xml" does not pass as inside
            ' SII. An empty or Nothing folder falls back to the current directory.
            Dim Base As String = Path.GetFullPath(If(String.IsNullOrEmpty(Carpeta), ".", Carpeta))
            ' The trailing separator stops "C:\SII" from matching "C:\SII2\a.xml" as a plain
            ' prefix.
            If Not Base.EndsWith(Path.DirectorySeparatorChar.ToString()) Then Base &= Path.DirectorySeparatorChar
            Dim Completa As String = Path.GetFullPath(Ruta)
            ' The comparison ignores case, so paths that differ only in letter case match.
            Return Completa.StartsWith(Base, StringComparison.OrdinalIgnoreCase)
        Catch
            ' Invalid path characters, a Nothing Ruta, or any other exception from GetFullPath
            ' count as outside the folder.
            Return False
        End Try
    End Function

End Class
