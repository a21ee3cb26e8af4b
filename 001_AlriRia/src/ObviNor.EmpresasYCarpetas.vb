Imports System.IO

Imports System.Text.Json

Imports System.Xml
Imports System.Text
Imports System.Collections.ObjectModel

Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Web.HttpServerUtility

Imports Newtonsoft

Partial Friend Class ObviNor

  Private Function LeerExtracto3(ByVal Cuenta As String, ByVal Empresa As String) As String
    Dim Campo As String
    Dim result As New System.Text.StringBuilder
    Dim Columnas As New ArrayList
    Columnas.Add("Cuenta")
    Columnas.Add("Fecha")
    Columnas.Add("Asiento")
    Columnas.Add("Descripcion")
    If GetTotal("Referencia", "") = "1" Then
      Columnas.Add("Referencia")
    End If

    Dim auxi As Double
    Dim aCargos As Double
    Dim aAbonos As Double
    Dim Total As Double
    Dim Apuntes As Integer

    Dim Nsf As New NSFileControl4.NSFile("", "")

    OpenTable(Nsf, Empresa, "Extra")

    Nsf.Filter("CUENTA = " & Cuenta)
    Nsf.MoveFirst()
    Do While Not Nsf.Eof()

      For Each Campo In Columnas
        result.Append(Trim(Nsf.Fields(Campo)) & vbTab)
      Next

      Total += Nsf.KField(6, 0)

      Select Case Nsf.KField(5, 0)
        Case "1"
          auxi = Nsf.KField(6, 0)
          aCargos += auxi
          result.Append(auxi & vbTab & vbTab)
        Case Else
          result.Append(vbTab)
          auxi = Nsf.KField(6, 0)
          aAbonos += auxi
          result.Append(auxi & vbTab)
      End Select
      result.Append(Total & vbCrLf)


      Apuntes += 1

      Nsf.MoveNext()
    Loop
    Nsf.CloseDB()
    If Apuntes > 1 Then
      If GetTotal("Referencia", "") = "1" Then
        result.Append("*" & vbTab & vbTab & vbTab & "TOTAL..." & vbTab & aCargos & vbTab & aAbonos & vbTab & Total & vbCrLf)
      Else
        result.Append("*" & vbTab & vbTab & "TOTAL..." & vbTab & aCargos & vbTab & aAbonos & vbTab & Total & vbCrLf)
      End If
    End If
    Return result.ToString
  End Function
  Private Function EmpresaRelacionada(ByVal Datos As String, ByVal Empresa As String) As String
    Dim Rel() As String = Parse(Datos, ",", False)
    Dim Emp As String = ""
    If UBound(Rel) > 0 Then
      If Rel(0).Trim <> "" Then
        Empresa = Rel(0).Trim
      End If
      If Rel(1) = "1" Then
        Emp = GetTotal("EMPRESA ANTERIOR", Empresa)
      Else
        Emp = GetTotal("EMPRESA PROXIMA", Empresa)
      End If
      If Emp = "" Then
        Return Emp
      Else
        If File.Exists(DatosDir("") & Emp & ".nst") Then
          If FileLen(DatosDir("") & Emp & ".nst") > 0 Then
            Return Emp

          Else
            File.Delete(DatosDir("") & Emp & ".nst")
          End If
        End If

      End If
    End If
    Return ""
  End Function
  Private Function PutFields(ByVal Campos As ArrayList, ByVal nsf As NSFileControl4.NSFile, ByVal Empresa As String) As String

    Dim d As String = DatosDir("")
    Dim NombreFichero As String = ""
    Dim result As New System.Text.StringBuilder
    For Each Campo As String In Campos
      Select Case Campo.ToUpper
        Case "ASIENTO"
          result.Append("<" & UCase(Campo) & ">" & Encode("<a href='javascript:LeerAsiento(""" & nsf.KField(1, 0) & """,""" & Trim(nsf.Fields(Campo)) & """)'>" & Trim(nsf.Fields(Campo)) & "</a>") & "</" & UCase(Campo) & ">")
        Case "DESCRIPCION"
          If File.Exists(d & Empresa & "\" & CFECHA(nsf.KField(1, 0)) & nsf.KField(3, 0) & nsf.KField(2, 0) & ".pdf") Then
            Dim pdftabel As String = "pdf" & CStr(nsf.BookMark)

            NombreFichero = "<a href=""javascript:ShowPDF('" & CFECHA(nsf.KField(1, 0)) & nsf.KField(3, 0) & nsf.KField(2, 0) & ".pdf', '" & Encode(nsf.KField(4, 0)).Trim & "','" & pdftabel & "')"" id='" & pdftabel & "'>" & Encode(nsf.KField(4, 0)).Trim & "</a>"
          Else
            NombreFichero = nsf.KField(4, 0)
          End If
          If nsf.KField(16, 0).Length > 0 Then
            NombreFichero &= GetNotas(nsf)
          End If

          result.Append("<" & UCase(Campo) & ">" & Encode(NombreFichero.Trim) & "</" & UCase(Campo) & ">")
        Case Else
          result.Append("<" & UCase(Campo) & ">" & Encode(Trim(nsf.Fields(Campo))) & "</" & UCase(Campo) & ">")
      End Select
    Next
    result.Append(vbCrLf)
    Return result.ToString
  End Function

  Private Function PutFields2(ByVal Campos As ArrayList, ByVal nsf As NSFileControl4.NSFile, ByVal Empresa As String, ByVal NotRightYear As Boolean) As String
    Dim Campo As String
    Dim d As String = DatosDir("")
    Dim NombreFichero As String = ""
    Dim result As New System.Text.StringBuilder
    For Each Campo In Campos
      result.Append("<TD>")
      Select Case Campo.ToUpper
        Case "ASIENTO"
          If NotRightYear Then
            result.Append(Trim(nsf.Fields(Campo)))
          Else
            result.Append("<a href='javascript:LeerAsiento(""" & nsf.KField(1, 0) & """,""" & Trim(nsf.Fields(Campo)) & """,""" & Trim(Empresa) & """)'>" & Trim(nsf.Fields(Campo)) & "</a>")
          End If
        Case "DESCRIPCION"
          If File.Exists(d & Empresa & "\" & CFECHA(nsf.KField(1, 0)) & nsf.KField(3, 0) & nsf.KField(2, 0) & ".pdf") Then
            Dim pdftabel As String = "pdf" & CStr(nsf.BookMark)
            NombreFichero = "<a href=""javascript:ShowPDF('" & CFECHA(nsf.KField(1, 0)) & nsf.KField(3, 0) & nsf.KField(2, 0) & ".pdf&empresa=" & Empresa & "', '" & Encode(nsf.KField(4, 0)).Trim & "','" & pdftabel & "')"" id='" & pdftabel & "'>" & Encode(nsf.KField(4, 0)).Trim & "</a>"
          Else
            NombreFichero = Encode(nsf.KField(4, 0))
          End If
          If nsf.KField(16, 0).Trim.Length > 0 Then
            NombreFichero &= "&nbsp&nbsp<a href=""javascript:ShowNotas('" & CStr(nsf.BookMark) & "')""><b>*</b></a>"
          End If
          result.Append(NombreFichero)
        Case Else
          result.Append(Encode(Trim(nsf.Fields(Campo))))
      End Select
      result.Append("</TD>")
    Next
    Return result.ToString
  End Function
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Function LeerEmpresasPorCarpeta2(ByVal Carpeta As String) As String
    Dim Base As String = UserDir() & "DATOS\"
    Dim result As String = "<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf
    result &= "<Empresas>" & vbCrLf
    If Not CarpetaDentroDe(Base, Carpeta) Then
      result &= "</Empresas>" & vbCrLf
      Return result
    End If
    Dim f As String = Dir(Base & Carpeta & "\*.nst")
    Do While Len(f)
      If Trim(UCase(f)) <> ".NST" Then
        result &= "<EMPRESA>" & vbCrLf
        result &= "<Name>"
        result &= Encode(Left(f, Len(f) - 4))
        result &= "</Name>" & vbCrLf
        result &= "</EMPRESA>" & vbCrLf
      End If
      f = Dir()
    Loop
    result &= "</Empresas>" & vbCrLf
    Return result
  End Function
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Function LeerEmpresasPorCarpeta(ByVal Carpeta As String) As String
    Dim Base As String = UserDir() & "DATOS\"
    Dim result As New System.Text.StringBuilder
    If Not CarpetaDentroDe(Base, Carpeta) Then
      Return result.ToString
    End If
    Dim f As String = Dir(Base & Carpeta & "\*.nst")
    Do While Len(f)
      If Trim(UCase(f)) <> ".NST" Then
        result.Append(Encode(Left(f, Len(f) - 4)) & ",")
      End If
      f = Dir()
    Loop
    Return result.ToString
  End Function
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Function LeerEmpresas() As String

    Dim CO As String = CheckOrphans()
    If CO.StartsWith("ERROR") Then
      Return CO
    End If
    Dim f As String
    Dim result As String = "<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf
    result &= "<Empresas>" & vbCrLf
    result &= "<EMPRESA>" & vbCrLf
    result &= "<Name>"
    result &= "</Name>" & vbCrLf
    result &= "</EMPRESA>" & vbCrLf

    f = Dir(DatosDir("") & "*.nst")
    Do While Len(f)
      If Trim(UCase(f)) <> ".NST" Then
        result &= "<EMPRESA>" & vbCrLf
        result &= "<Name>"
        result &= Encode(Left(f, Len(f) - 4))
        result &= "</Name>" & vbCrLf
        result &= "</EMPRESA>" & vbCrLf
      End If
      f = Dir()
    Loop
    result &= "</Empresas>" & vbCrLf
    Return result
  End Function
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Function CheckOrphans() As String
    Dim Num(99) As Boolean
    Dim HasFantasma(99) As Boolean
    Dim fantasma As Boolean
    Dim numemp As Integer
    Dim fnst As String
    Dim fnsd As String
    Dim sd As String
    Dim F As Integer = FreeFile()
    Dim Cadflagbin As String = "  "
    Try
      For Each fnst In Directory.GetFiles(DatosDir(""), "*.nst", SearchOption.TopDirectoryOnly)
        FileOpen(F, fnst, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        Cadflagbin = "  "
        FileGet(F, Cadflagbin)
        FileClose(F)
        numemp = CInt(Val(Cadflagbin))
        If numemp = 0 Then
          Try
            File.Delete(fnst)
          Catch ex As Exception

          End Try
          Continue For
        End If
        Num(numemp) = True
      Next
      For Each fnsd In Directory.GetFiles(DatosDir(""), "*.nsd", SearchOption.TopDirectoryOnly)
        sd = Mid(fnsd, Len(fnsd) - 5, 2)
        If IsNumeric(sd) AndAlso Num(CInt(sd)) = False Then
          HasFantasma(CInt(sd)) = True
          fantasma = True
        End If
      Next
      If fantasma Then
        For i As Integer = 1 To 99
          If HasFantasma(i) Then
            CreateEmp(i)
          End If
        Next
      End If
    Catch ex As Exception
      If Err().Number = 76 Then
        Directory.CreateDirectory(DatosDir(""))
      End If
      Return "ERROR:" & ex.ToString
    End Try
    Return ""
  End Function
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Sub CreateEmp(ByVal Num As Integer)
    Dim Codigo As String
    Dim F As Integer
    Dim Total As XTotal
    Dim Object2 As Tot2
    Codigo = Format(Num, "00")

    With Total
      .Año = GetAño(Codigo)
      .Comun = Codigo
      .mes = "01"
      .Apertura = "01"
      .IvaIgic = "0"
      .apuntes = 0
      .PAGINAS = 0
      .CARGOSA = 0
      .ABONOSA = 0
      .CARGOSD = 0
      .ABONOSD = 0
      .BORRADOR = "0"
      .LINEAS = "66"
      .COMPRIMIDO = "15"
      .CHECK = "0"
      .PASSWORD1 = "    "
      .PASSWORD2 = "    "
      .AUTOMATICO = "0'"
      .AVISOS = "0"
      .DOCUMENTO = "000000"
    End With

    With Object2
      .capital_social = 0
      .CP = ""
      .direccion = ""
      .nif = ""
      .poblacion = ""
      .Provincia = ""
      .Ref = ""
    End With
    F = FreeFile()
    FileOpen(F, DatosDir("") & "Emp" & Codigo & ".nst", OpenMode.Binary, OpenAccess.Write, OpenShare.LockReadWrite)
    FilePut(F, Total, 1)
    FilePut(F, Object2, 513)
    FileClose(F)

  End Sub
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Function GetAño(ByVal comun As String) As String
    Dim Fich As New FileInfo(DatosDir("") & "EXTRA" & comun & ".NSD")
    If Fich.Exists AndAlso FileLen(DatosDir("") & "EXTRA" & comun & ".NSD") > 0 Then
      Dim Fichero As Integer = FreeFile()
      FileOpen(Fichero, DatosDir("") & "EXTRA" & comun & ".NSD", OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
      Dim FechaBlanco As String = "  "
      FileGet(Fichero, FechaBlanco, 1)
      FileClose(Fichero)
      Return Chr(Asc(Left(FechaBlanco, 1)) - 17) & Mid(FechaBlanco, 2, 1)
    End If
    Return Microsoft.VisualBasic.Right(System.DateTime.Now.Year.ToString, 2)
  End Function
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Function LeerCarpetas() As String
    Dim BaseDir As String = DatosBaseDir()
    Dim entries As String = Dir(BaseDir & "*.*", FileAttribute.Directory)
    Dim NumEntries As Integer
    Dim result As String = "<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf
    result &= "<Empresas>" & vbCrLf
    Do While Len(entries)
      If (GetAttr(BaseDir & entries) And vbDirectory) = (vbDirectory) Then
        NumEntries += NumEntries
        result &= "<EMPRESA>" & vbCrLf
        result &= "<Name>"
        result &= Encode(entries)
        result &= "</Name>" & vbCrLf
        result &= "</EMPRESA>" & vbCrLf
      End If
      entries = Dir()
    Loop

    result &= "</Empresas>" & vbCrLf
    Return result

  End Function
  Private Function LeerCarpetasSelvoRio() As String
    Dim BaseDir As String = DatosBaseDir()
    Dim i As Integer
    BaseDir = Left(BaseDir, Len(BaseDir) - 1)
    Dim Carpetas() As String = Split(AddCarpeta(BaseDir), vbCrLf)
    Dim Folder As String
    Dim i2 As Integer
    Dim found As Boolean
    If IO.Directory.Exists(UserDir() & "BACKUP") Then
      Dim mylist As ReadOnlyCollection(Of String) = IO.Directory.GetDirectories(UserDir() & "BACKUP").ToList().AsReadOnly

      For Each Folder In mylist
        found = False
        For i2 = 0 To UBound(Carpetas)
          If Folder.Substring(InStrRev(Folder, "\")).ToUpper = Carpetas(i2).Substring(InStrRev(Carpetas(i2), "\")).ToUpper Then
            found = True
            Exit For
          End If
        Next
        If Not found Then
          If Not IO.Directory.Exists(DatosBaseDir() & Folder.Substring(InStrRev(Folder, "\"))) Then
            IO.Directory.CreateDirectory(DatosBaseDir() & Folder.Substring(InStrRev(Folder, "\")))
          End If
          If Carpetas(Carpetas.GetUpperBound(0)) <> "" Then
            ReDim Preserve Carpetas(Carpetas.GetUpperBound(0) + 1)
          End If
          Carpetas(Carpetas.GetUpperBound(0)) = BaseDir & "\" & Folder.Substring(InStrRev(Folder, "\"))
        End If
      Next
    End If

    i2 = BaseDir.Length + 1
    Dim result As String = "<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf
    result &= "<Empresas>" & vbCrLf

    For i = 0 To UBound(Carpetas)
      Carpetas(i) = FixName(Carpetas(i), i2)
      If Carpetas(i) > "" Then
        result &= "<EMPRESA>" & vbCrLf
        result &= "<Name>"
        result &= Encode(Carpetas(i))
        result &= "</Name>" & vbCrLf
        result &= "</EMPRESA>" & vbCrLf
      End If
    Next i
    result &= "</Empresas>" & vbCrLf
    Return result
  End Function
  Private Function LeerCarpetasSelvoRio2() As String
    Dim i As Integer
    Dim result As String = ""
    Dim UpperBase As String = DatosBaseDir()
    UpperBase = Left(UpperBase, Len(UpperBase) - 1)
    Dim Carpetas() As String = Split(AddCarpeta(UpperBase), vbCrLf)

    For i = 0 To UBound(Carpetas)
      Carpetas(i) = FixName(Carpetas(i), UpperBase.Length + 1)
      If result.Length > 0 Then
        result &= ","
      End If
      result &= Encode(Carpetas(i))
    Next i
    AuditFile(result)
    Return result
  End Function
  Private Function CarpetaDentroDe(ByVal Base As String, ByVal Carpeta As String) As Boolean
    Dim Raiz As String = Path.GetFullPath(Base).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    Dim Destino As String = Path.GetFullPath(Base & Carpeta & "\").TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    Return Destino.StartsWith(Raiz, StringComparison.OrdinalIgnoreCase)
  End Function
  Private Function FixName(ByVal Name As String, ByVal StartPos As Integer) As String
    If Name.Length < StartPos Then
      Return ""
    End If
    Return Name.Substring(StartPos)
  End Function
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Function AddCarpeta(ByVal Carpeta As String) As String

    Try
      AuditFile(Carpeta)
      Dim thisCarpeta As String = ""
      Dim carpetas As String = ""
      Dim SubFolder As String
      Dim mylist As ReadOnlyCollection(Of String) = IO.Directory.GetDirectories(Carpeta).ToList().AsReadOnly
      For Each SubFolder In mylist
        carpetas &= AddCarpeta(SubFolder)
      Next
      If Len(Dir(Carpeta & "\*.nst")) > 0 Then
        thisCarpeta = Carpeta & vbCrLf
      End If
      If Len(carpetas) > 0 Then
        thisCarpeta &= carpetas
      End If
      Return thisCarpeta
    Catch ex As Exception
      AuditFile(ex.Message)
      Return "ERROR: " & ex.Message
    End Try
  End Function
  Private Function ArchivosExcel(ByVal RDR As System.Xml.XmlTextReader) As String
    Dim [Shared] As Boolean = False
    Dim Contador As Integer
    Dim i As Integer
    While RDR.Read
      If RDR.NodeType = System.Xml.XmlNodeType.Element Then
        Select Case UCase(RDR.Name)
          Case "COMPARTIDO"
            RDR.Read()
            If RDR.Value = "1" Then
              [Shared] = True
            End If
        End Select
      End If
    End While

    Dim result As String = "<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf
    result &= "<Empresas>" & vbCrLf
    Dim Carpeta As String = VBADir([Shared])
    Dim BaseDir As New DirectoryInfo(Carpeta)
    If Not BaseDir.Exists Then
      BaseDir.Create()
    End If
    Dim Carpetas() As IO.FileInfo = BaseDir.GetFiles("*.xls*")
    If Carpetas.Length = 0 Then
      result &= "<EMPRESA>" & vbCrLf
      result &= "<Name>"
      result &= "No hay Archivos"
      result &= "</Name>" & vbCrLf
      result &= "</EMPRESA>" & vbCrLf

    Else
      For i = 0 To UBound(Carpetas)
        Contador += Contador
        result &= "<EMPRESA>" & vbCrLf
        result &= "<Name>"
        result &= Encode(Carpetas(i).Name)
        result &= "</Name>" & vbCrLf
        result &= "</EMPRESA>" & vbCrLf
      Next i
    End If
    result &= "</Empresas>" & vbCrLf
    Return result

  End Function
  Private Function GetDirs(ByVal BaseDir As String) As String
    Dim di As New DirectoryInfo(BaseDir)
    Dim diar1 As DirectoryInfo()
    Dim dra As DirectoryInfo

    Try
      'Get a reference to each directory in that directory.
      diar1 = di.GetDirectories()

      'Display the names of the directories.
      For Each dra In diar1
        Console.WriteLine("The number of files in {0} is {1}", _
                          dra, dra.GetFiles().Length)
      Next dra
    Catch e As Exception

      Console.WriteLine("The process failed: {0}", e.ToString())
    End Try

    Return ""

  End Function

End Class
