Imports System.Web
Imports System.IO
Imports System.Reflection
Imports NSFileControl4

''' <summary>
''' Checks whether an invoice reference is already recorded for an account, using the company's data
''' files. The constructor resolves the company file, reads its two-character code and builds the
''' paths of the company's .NSD files from it. EXE then dispatches on the first pipe-separated
''' option, and CheckFactura uses the second and third options as account and reference. The VAT
''' book is searched before the journal, the first match found produces a message, and an empty
''' string means no duplicate was found.
''' </summary>
Public Class WSApunteModelo
Public User As String = ""
Public AppPath As String = ""
Public Menu As Menu
Public ID As String = ""
Public UserName As String = ""
Private Empresa As String = ""
Private ConfigDir As String = ""
Private TempDir As String = ""
Private DatosDir As String = ""
''' <summary>
''' Fixed two-character buffer: FileGet reads as many characters as the string holds, so it receives
''' the company code stored at the start of the company file.
''' </summary>
Private comun As String = Space(2)
Dim Emp As String = "", Planc As String = "", Costo1 As String = ""
Dim Extra1 As String = "", Iva1 As String = "", Anali1 As String = ""
Dim Cartera As String = "", Ret01 As String = "", Opcion() As String
Dim IvaS As String = "", IvaR As String = "", EfectosP As String = "", EfectosC As String = ""


Public Sub New(ConfigDir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        ConfigDir = ConfigDir1
        TempDir = ConfigDir.ToUpper.Replace("CONFIG", "Temp")
        DatosDir = DatosDir1
        Empresa = Empresa1
        ' A value containing a backslash is taken as a full path; otherwise DatosDir is prefixed
        ' directly, so it must already end with a separator.
        If Empresa1.Contains("\") Then
            Emp = Empresa
        Else
            Emp = DatosDir & Empresa & ".nst"
        End If
        If Not IO.File.Exists(Emp) Then Err.Raise(50500, , "La empresa no existe: " & Empresa)
        Dim fp As Integer = FreeFile()
        FileOpen(fp, Emp, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
        FileGet(fp, comun, 1)
        FileClose(fp)

        ' Every data file name embeds the code, e.g. code 01 gives PLANC01.NSD.
        Planc = DatosDir & "PLANC" & comun & ".NSD"
        Costo1 = DatosDir & "COSTO" & comun & ".NSD"
        Extra1 = DatosDir & "EXTRA" & comun & ".NSD"
        Iva1 = DatosDir & "IVA01" & comun & ".NSD"
        Cartera = DatosDir & "EFECT" & comun & ".NSD"
        Anali1 = DatosDir & "ANALI" & comun & ".NSD"
        Ret01 = DatosDir & "RET01" & comun & ".NSD"
        ' Index 0 selects the operation, and 1 and 2 feed CheckFactura, so that operation needs at
        ' least three parts.
        Opcion = Opcion1.Split("|")
End Sub

Public Function EXE() As String
        Select Case Opcion(0)
            Case "CHECKFACTURA"
                Return CheckFactura()

            Case Else
                Return ""
        End Select
End Function

Public Function CheckFactura() As String
        Dim oFileExt As New NSFile("", "", False)
        oFileExt.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)

        Dim oFileIva As New NSFile("", "", False)
        oFileIva.OpenFile(Iva1, System.Reflection.Assembly.GetExecutingAssembly)
        Dim errores As String = ""
        Dim sCli As String = Opcion(1)
        Dim sRef As String = "Factura No.= "
        ' Any account starting with 430 is replaced by the pattern 430*, and both searches below
        ' use that pattern instead of the exact account.
        If sCli.StartsWith("430") Then sCli = "430*"
        Try
            ' References longer than 16 characters are matched against the extended invoice field
            ' instead of the invoice number field.
            If Len(Opcion(2)) > 16 Then sRef = "FACTURA EXTEND = "
            oFileIva.Filter("CLIENTE/PROVEEDOR = " & sCli.Trim() & " and " & sRef & Opcion(2), 0, 2000000000, "", "")

            If oFileIva.RecordCount > 0 Then
                errores = "La referencia " & Opcion(2) & " ya existe en el Libro de Iva/Igic <br> y en el asiento " & oFileIva.KField(8, 0) & " para el proveedor " & sCli.Trim()
            Else
                ' Only reached when the VAT book has no match, so at most one message is returned.
                oFileExt.Filter("CUENTA = " & sCli.Trim() & " And Referencia =" & Opcion(2), 0, 2000000000, "", "")
                If oFileExt.RecordCount > 0 Then
                    errores = "La referencia " & Opcion(2) & " ya existe en el diario <br> en el asiento " & oFileExt.KField(3, 0) & " para el proveedor " & sCli.Trim()
                End If
            End If
        Catch ex As Exception
            ' Open or filter errors come back as message text, like a duplicate report; the
            ' Finally block still closes both files.
            errores = ex.Message
        Finally
            oFileExt.CloseDB()
            oFileIva.CloseDB()
        End Try

        Return errores
End Function
End Class
