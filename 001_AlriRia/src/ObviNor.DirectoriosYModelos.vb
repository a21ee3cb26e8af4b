Imports System.Text.Json
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json


Partial Class ObviNor


    Private Function ReadDirs(TemDir As String, Position As Integer) As String
        Dim Dirs() As String
        Try
            Dirs = Directory.GetDirectories(TemDir)
        Catch ex As Exception
            If Err.Number = 76 Then
                Directory.CreateDirectory(TemDir & "Mis apuntes modelo")
                Dirs = Directory.GetDirectories(TemDir)
            Else
                Return ex.Message
            End If
        End Try
        Dim UnDir As String = ""
        Dim Resultado As String = ""
        Dim sTemp As String = ""
        Dim Name4 As String = ""
        Name4 = Path.GetFileName(TemDir)
        If Position = 0 Then
            Resultado = "<Apuntes_Modelo>" & vbCrLf
        Else
            Resultado = Resultado & Space(5 * Position) & "<TreeNode text=""" & Encode(Name4) & """ Value=""" & Encode(Name4) & """>" & vbCrLf
        End If
        For Each UnDir In Dirs
            sTemp = ReadDirs(UnDir, Position + 1)
            If sTemp = "X" Then
                Return "X"
            End If
            Resultado = Resultado & sTemp
            If Position > 0 Then
                Resultado = Resultado & Space(10 * Position) & "</TreeNode>" & vbCrLf
            Else
                Resultado = Resultado & Space(5) & "</TreeNode>" & vbCrLf
            End If
        Next
        Dim di As New IO.DirectoryInfo(TemDir)
        Dim aryFi As IO.FileInfo() = di.GetFiles()
        Dim Fi As IO.FileInfo
        If aryFi.Length > 0 Then
            For Each Fi In aryFi
                If InStr(Fi.Name, "  ") > 0 Then
                    Return "X"
                End If
                If InStr(UCase(Fi.Name), " .NSM") > 0 Then
                    Return "X"
                End If
                If Fi.Length = 0 Then
                    Return "X"
                End If
                Resultado = Resultado & Space(5 * (Position + 3)) & "<TreeNode text=""TEXTO"" Value=""" & Encode(Left(Fi.Name, Len(Fi.Name) - 4)) & ChrW(&HA0) & """></TreeNode>" & vbCrLf
            Next
        End If
        If Position = 0 Then Resultado = Resultado & "</Apuntes_Modelo>"
        Return Resultado
    End Function
    Private Function ReadDirs2(TemDir As String, Position As Integer, NombreFunccion As String) As String
        Dim sb As New StringBuilder
        Dim Dirs() As String
        Try
            Dirs = Directory.GetDirectories(TemDir)
        Catch ex As Exception
            If Err.Number = 76 Then
                Directory.CreateDirectory(TemDir & "Mis apuntes modelo")
                Dirs = Directory.GetDirectories(TemDir)
            Else
                Return ex.Message
            End If
        End Try
        Dim UnDir As String = ""
        Dim Resultado As String = ""
        Dim sTemp As String = ""
        Dim FolderID As String = "LL_" & Replace(Now.ToLongTimeString(), ":", "_").Substring(3)
        Dim Name4 As String = ""
        Name4 = Mid(TemDir, InStrRev(TemDir, "\") + 1)
        If Position = 0 Then
            Dim clpant As String = Me("COLORPANTALLA", "")
            sb.Append("<div id='markup' class= 'roundCorners' style='padding-right: 20px; padding-top: 2px; padding-bottom: 2px; padding-left: 2px; background-color:" & clpant & ";text-align:left; font-size: 16px;'>" & vbCrLf)
            sb.Append("   <ul id='UL" & FolderID & "' class='nsLL'>" & vbCrLf)
        Else
            sb.Append(Space(10 * Position) & "<li class='nsLL'>" & Encode(Name4) & vbCrLf)
            sb.Append(Space(10 * Position) & "   <ul>" & vbCrLf)
        End If
        For Each UnDir In Dirs
            sTemp = ReadDirs2(UnDir, Position + 1, NombreFunccion)
            If sTemp = "X" Then
                Return "X"
            End If
            sb.Append(sTemp)
        Next
        Dim Result As String = ""
        Dim di As New IO.DirectoryInfo(TemDir)
        Dim aryFi As IO.FileInfo() = di.GetFiles()
        Dim Fi As IO.FileInfo
        If aryFi.Length > 0 Then
            Result = Replace(TemDir.Substring(ModeloDir.Length), "\", "/") & "/"
            For Each Fi In aryFi
                If InStr(Fi.Name, "  ") > 0 Then
                    Return "X"
                End If
                If InStr(UCase(Fi.Name), " .NSM") > 0 Then
                    Return "X"
                End If
                If InStr(Fi.Name, "'") > 0 Then
                    Return "X"
                End If
                If InStr(Fi.Name, "&") > 0 Then
                    Return "X"
                End If
                If Fi.Length = 0 Then
                    Return "X"
                End If
                sb.Append(Space(10 * Position) & "     <li><a href='javascript:" & NombreFunccion & "(""" & Encode(Result & Left(Fi.Name, Len(Fi.Name) - 4)) & """) '>" & Encode(Left(Fi.Name, Len(Fi.Name) - 4)) & "</a></li>" & vbCrLf)
            Next
        End If
        If Position = 0 Then
            sb.Append("   </ul>" & vbCrLf)
            sb.Append("</div>" & vbCrLf)
        Else
            sb.Append(Space(10 * Position) & "   </ul>" & vbCrLf)
            sb.Append(Space(10 * Position) & "</li>" & vbCrLf)
        End If
        Return sb.ToString
    End Function
    Private Function ReadDirs3(TemDir As String, Optional Position As Integer = 0) As String
        Dim sb As New StringBuilder
        Dim k As Integer = ModeloDir.Length
        Dim Dirs() As String
        Dim sub1 As String = TemDir.Substring(k).Replace("\", "/") & "/"
        If sub1 = "/" Then
            sub1 = ""
        End If
        Try
            Dirs = Directory.GetDirectories(TemDir)
        Catch ex As Exception
            If Err.Number = 76 Then
                Directory.CreateDirectory(TemDir & "Mis apuntes modelo")
                Dirs = Directory.GetDirectories(TemDir)
            Else
                Return ex.Message
            End If
        End Try
        Dim UnDir As String = ""
        Dim sTemp As String = ""
        Dim Name4 As String = ""
        Name4 = Mid(TemDir, InStrRev(TemDir, "\") + 1)

        If Dirs.Length = 0 Then
            Return ""
        End If
        For Each UnDir In Dirs
            If UnDir.Contains("_Online") Then
                Continue For
            End If
            sb.Append(UnDir.Substring(k).TrimStart("/"c) & ",")
            sTemp = ReadDirs3(UnDir, Position + 1)
            If sTemp.Length > 0 Then
                sb.Append(sTemp)
                If sTemp.EndsWith(",") = False Then
                    sb.Append(",")
                End If
            End If
        Next

        If Position > 0 Then
            Return sb.ToString
        End If
        If sb.Length > 0 Then
            Return sb.ToString.Substring(0, sb.Length - 1)
        End If
        Return ""
    End Function
    Private Function ReadDirs3old(TemDir As String, Optional Position As Integer = 0) As String
        Dim sb As New StringBuilder
        Dim Dirs() As String
        Dim Root As String = TemDir.Substring(ModeloDir.Length).Replace("\", "/") & "/"
        If Root = "/" Then
            Root = ""
        End If
        Try
            Dirs = Directory.GetDirectories(TemDir)
        Catch ex As Exception
            If Err.Number = 76 Then
                Directory.CreateDirectory(TemDir & "Mis apuntes modelo")
                Dirs = Directory.GetDirectories(TemDir)
            Else
                Return ex.Message
            End If
        End Try
        Dim UnDir As String = ""
        Dim sTemp As String = ""
        Dim Name4 As String = ""
        Name4 = Mid(TemDir, InStrRev(TemDir, "\") + 1)
        For Each UnDir In Dirs
            sTemp = ReadDirs3(UnDir, Position + 1)
            sb.Append(Root & sTemp)
        Next
        If Position > 0 Then
            sb.Append(Encode(Name4 & ","))
            Return sb.ToString
        Else
            Return sb.ToString.Substring(0, sb.Length - 1)
        End If
    End Function
    Private Function GetFolders2(ByVal S As String, ByVal Root As String, ByVal Funct As String, ByVal AspxPage As String, ByVal CloseOnOk As String) As String
        Dim D() As String = Directory.GetDirectories(Root)
        If D.Length = 0 Then
            Return ""
        End If
        Dim Spc As String = "     "
        Dim S1 As String = ""
        For Each Dir As String In D
            Dim S2 As String
            S2 = GetFolders2(S, Dir, Funct, AspxPage, CloseOnOk)
            Dim di As New DirectoryInfo(Dir)
            Dim NST() As FileInfo
            NST = di.GetFiles("*.nst")
            Dim FolName As String
            FolName = Dir.Substring(Dir.LastIndexOf("\") + 1)
            If NST.Length > 0 Then
                Dir = Dir.Replace("\", "/") & "/"
                S1 = S1 & Spc & "<li><a href='javascript:NS.MenuAjax(""" & Funct & """,""" & AspxPage & """,""" & Dir & """,""" & """,""" & """,""" & ID & """," & CloseOnOk & ")'>" & FolName & "</a></li>" & vbCrLf
            Else
                If S2 > "" Then S1 = S1 & Spc & "<li>" & FolName & "</li>"
            End If
            If S2.Length > 0 Then
                S1 = S1 & S2
            End If
        Next
        S = S & vbCrLf & Spc & "<ul>" & vbCrLf & S1 & Spc & "</ul>" & vbCrLf
        Return S
    End Function
    Private Function GetFolders(ByVal ID As String, ByVal RootFolder As String, ByVal Position As Integer, ByVal FunctionName As String, ByVal FileType As String, ByVal ShowExtensions As Boolean, ByVal BackGroundColor As String, ByVal ASPXPage As String, ByVal Funct As String, ByVal ReturnFullPath As Boolean, ByVal MainPath As String, ByVal BackGroundImage As String, ByVal CloseOnOk As String, ByVal Bottom As Boolean) As String

        Funct = Funct & "2"

        Dim sBackImage As String = ""
        If BackGroundImage <> "" Then
            sBackImage = "background-image: url(" & BackGroundImage & ");"
        End If
        Dim sb As New StringBuilder
        sb.Append("<div id='markup" & ID & "' class= 'roundCorners' style='padding-right: 20px; padding-top: 2px; padding-bottom: 2px; padding-left: 2px; background-color:" & BackGroundColor & ";" & sBackImage & "text-align:left; font-size: 16px;'>" & vbCrLf)
        sb.Append("   <ul id='UL" & ID & "' class='nsLL'>" & vbCrLf)

        Dim s As String = ""
        sb.Append(GetFolders2(s, RootFolder, Funct, ASPXPage, CloseOnOk))
        sb.Append("   </ul>" & vbCrLf)
        sb.Append("</div>" & vbCrLf)
        Return sb.ToString
    End Function
    Private Function GetFilesFromFolders(ByVal ID As String, ByVal RootFolder As String, ByVal Position As Integer, ByVal FunctionName As String, ByVal FileType As String, ByVal ShowExtensions As Boolean, ByVal BackGroundColor As String, ByVal ASPXPage As String, ByVal Funct As String, ByVal ReturnFullPath As Boolean, ByVal MainPath As String, ByVal BackGroundImage As String, ByVal CloseOnOk As String, Optional ByVal Bottom As Boolean = False) As String
        Dim MaxEmpresas As Integer = 1000000
        Dim sb As New StringBuilder
        Dim Sb2 As New StringBuilder
        If MainPath.EndsWith("\") = False Then MainPath = MainPath & "\"
        Dim Dirs() As String
        Try
            If FileIO.FileSystem.DirectoryExists(RootFolder) = False Then
                FileIO.FileSystem.CreateDirectory(RootFolder)
            End If
            Dirs = Directory.GetDirectories(RootFolder)
        Catch ex As Exception
            Return "ERROR:" & ex.Message & "<br/>"
        End Try
        Dim UnDir As String = ""
        Dim sTemp As String = ""
        Dim Name4 As String = ""

        Dim sBackImage As String = ""
        If BackGroundImage <> "" Then
            sBackImage = "background-image: url(" & BackGroundImage & ");"
        End If
        Name4 = Path.GetFileName(RootFolder)
        If Position = 0 Then
            sb.Append("<div id='markup" & ID & "' class= 'roundCorners' style='padding-right: 20px; padding-top: 2px; padding-bottom: 2px; padding-left: 2px; background-color:" & BackGroundColor & ";" & sBackImage & "text-align:left; font-size: 16px;'>" & vbCrLf)
            sb.Append("   <ul id='UL" & ID & "' class='nsLL'>" & vbCrLf)
        End If
        Dim di As New IO.DirectoryInfo(RootFolder)
        Dim aryFi As IO.FileInfo() = Array.FindAll(di.GetFiles(), Function(F) LCase(F.Name) Like LCase(FileType))

        Dim Hay As Boolean = False
        If aryFi.Length > 0 And Position > 0 Then
            sb.Append(Space(10 * Position) & "<li class='nsLL'>" & Name4 & vbCrLf)
            sb.Append(Space(10 * Position) & "   <ul>" & vbCrLf)
            Hay = True
        End If
        Dim ContarEmpresas As Boolean = False
        If FileType.ToLower = "*.nst" And Funct = "11A" Then
            ContarEmpresas = True
        End If
        For Each UnDir In Dirs
            sTemp = GetFilesFromFolders(ID, UnDir, Position + 1, FunctionName, FileType, ShowExtensions, BackGroundColor, ASPXPage, Funct, ReturnFullPath, MainPath, BackGroundImage, CloseOnOk, False)
            If sTemp = "X" Or sTemp = "Y" Then
                Return sTemp
            End If
            If sTemp.Length > 0 And Hay = False And Position > 0 Then
                Hay = True
                sb.Append(Space(10 * Position) & "<li class='nsLL'>" & Name4 & vbCrLf)
                sb.Append(Space(10 * Position) & "   <ul>" & vbCrLf)
            End If
            sb.Append(sTemp)
        Next
        Dim Result As String = ""
        Dim FileName0 As String = ""
        Dim FileName2 As String = ""
        If aryFi.Length > 0 And Bottom = False Then
            If ContarEmpresas Then
                Me.TotalNumerodeEmpresas += aryFi.Length
                If Me.TotalNumerodeEmpresas > MaxEmpresas Then
                    Return "Y"
                End If
            End If
            If InStr(Result, "'") > 0 Then
                Return ""
            End If
            If ReturnFullPath Then
                Result = RootFolder.Replace("\", "/") & "/"
            Else
                Result = RootFolder.Substring(MainPath.Length).Replace("\", "/") & "/"
            End If
            Result = Encode(Result)

            For Each FileI As IO.FileInfo In aryFi
                FileName0 = Encode(FileI.Name)
                FileName0 = FileName0.Replace("'", "&apos;")
                FileName2 = FileName0
                If ShowExtensions = False Then
                    FileName2 = FileName2.Substring(0, FileName2.Length - FileI.Extension.Length)
                End If
                If FunctionName.Length > 0 Then
                    sb.Append(Space(10 * Position) & "     <li><a href='javascript:" & FunctionName & "(""" & Funct & """,""" & ASPXPage & """,""" & Result & FileName0 & """)'>" & FileName2 & "</a></li>" & vbCrLf)
                Else
                    sb.Append(Space(10 * Position) & "     <li><a href='javascript:NS.MenuAjax(""" & Funct & """,""" & ASPXPage & """,""" & Result & FileName0 & """,""" & """,""" & """,""" & ID & """," & CloseOnOk & ")'>" & FileName2 & "</a></li>" & vbCrLf)
                End If
            Next
        End If
        If Position = 0 Then
            sb.Append("   </ul>" & vbCrLf)
            sb.Append("</div>" & vbCrLf)
        Else
            If Hay Then
                sb.Append(Space(10 * Position) & "   </ul>" & vbCrLf)
                sb.Append(Space(10 * Position) & "</li>" & vbCrLf)
            End If
        End If
        Return sb.ToString
    End Function

    Private Function Encode(ByVal Text As String) As String
        Text = WebUtility.HtmlEncode(Text)
        Return Text.Replace("'", "&apos;")
    End Function
    Private Function Decode(ByVal Text As String) As String
        Text = WebUtility.HtmlDecode(Text)
        Return Text.Replace("'", "&apos;")
    End Function
    Private Function UrlEncode(ByVal Text As String) As String
        Text = WebUtility.UrlEncode(Text)
        Return Text.Replace("'", "&apos;")
    End Function
    Private Function UrlDecode(ByVal Text As String) As String
        Text = WebUtility.UrlDecode(Text)
        Return Text
    End Function

    Private Function SvrMapPath() As String
        Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "")
    End Function
    Private Function CleanSpacesFromFiles(TemDir As String, Position As Integer) As String
        Dim Dirs() As String = Directory.GetDirectories(TemDir)
        Dim UnDir As String = ""
        Dim sTemp As String = ""
        Dim tmp1 As String = ""
        Dim Name4 As String = ""
        Name4 = Mid(TemDir, InStrRev(TemDir, "\") + 1)
        For Each UnDir In Dirs
            sTemp = CleanSpacesFromFiles(UnDir, Position + 1)
            If sTemp <> "" Then Return sTemp
        Next
        Dim d1 As New DirectoryInfo(TemDir)
        Dim FI As FileInfo() = d1.GetFiles()
        If FI.Length > 0 Then
            Try
                For Each fitemp As FileInfo In FI
                    If fitemp.Length = 0 Then
                        fitemp.Delete()
                    End If
                Next
                For Each fitemp As FileInfo In FI
                    fitemp.Refresh()
                    If Not fitemp.Exists Then Continue For
                    FixFileName(fitemp, "  ", " ")
                    FixFileName(fitemp, " .NSM", ".NSM")
                    FixFileName(fitemp, "'", "_")
                    FixFileName(fitemp, "&", "_")
                Next
            Catch ex As Exception
                Return "ERROR: " & ex.Message & " " & tmp1
            End Try
        End If
        Return ""
    End Function
    Private Sub FixFileName(fitemp As FileInfo, BadStr As String, GoodStr As String)
        If InStr(fitemp.Name.ToUpper, BadStr) > 0 Then
            Dim Contador As Integer = 0
            Dim Str2 As String = Replace(fitemp.Name, BadStr, GoodStr)
            While Len(Dir(fitemp.DirectoryName & "\" & Str2)) > 0
                Contador += 1
                Str2 = Left(Str2, Len(Str2) - 4) & Contador & ".NSM"
            End While
            fitemp.MoveTo(fitemp.DirectoryName & "\" & Str2)
        End If
    End Sub
    Private Function LeerModelo(ByVal RDR As XmlTextReader) As String
        RDR.Read()
        Dim ModeloFile As String = RDR.Value.Trim
        If IsInsideFolder(ModeloFile, ModeloDir) AndAlso File.Exists(ModeloFile) Then
            Try
                Using ssr As New StreamReader(ModeloFile, New UTF8Encoding(False, True), True)
                    Return ssr.ReadToEnd()
                End Using
            Catch ex As System.Text.DecoderFallbackException
                Return File.ReadAllText(ModeloFile, System.Text.Encoding.GetEncoding(1252))
            End Try
        Else
            Return ""
        End If
    End Function
    Private Function IsInsideFolder(ByVal FilePath As String, ByVal BaseFolder As String) As Boolean
        Try
            Dim BaseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(BaseFolder), ".", BaseFolder))
            If Not BaseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                BaseFull &= Path.DirectorySeparatorChar
            End If
            Dim FullPath As String = Path.GetFullPath(FilePath)
            Return FullPath.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function LeerModeloVars(RDR1 As String) As String
        Dim DB As New NSFileControl4.NSFile("", "", False)
        Dim DBPLANC As New NSFileControl4.NSFile("", "", False)
        Dim xmlDoc As XmlDocument = LoadSafeXmlDocument(RDR1)
        Dim oNode As XmlNode
        Dim Variable As String
        Dim ValorDefecto As String
        oNode = xmlDoc.SelectSingleNode("/LEERMODELOVARS")
        Dim Empresa As String = UrlDecode(oNode.Item("EMPRESA").InnerText)
        EmpName = DatosDir("") & Empresa & ".nst"

        OpenTable(DB, Empresa, "Datos")
        OpenTable(DBPLANC, Empresa, "PLANC")
        Try
        For Each oNode In xmlDoc.SelectNodes("/LEERMODELOVARS/VARS/VAR")
            Variable = oNode.Item("VARIABLE").InnerText
            ValorDefecto = oNode.Item("VALOR").InnerText
            If Left(Variable, 6) = "TITULO" Then
                DB.Filter("CUENTA LIKE " & ValorDefecto & "*", 0, 2000000000, "", "")
                If DB.Eof = False Then
                    ValorDefecto = Trim(DB.KField(2, 0))
                Else
                    DBPLANC.Filter("CUENTA LIKE " & ValorDefecto & "*", 0, 2000000000, "", "")
                    ValorDefecto = Trim(DBPLANC.KField(2, 0))
                End If
            ElseIf Left(Variable, 3) = "NIF" Then
                DB.Filter("CUENTA LIKE " & ValorDefecto & "*", 0, 2000000000, "", "")
                ValorDefecto = Trim(DB.KField(3, 0))
            ElseIf Left(Variable, 5) = "ORDEN" Then
                ValorDefecto = MainMenu.SharedSubs.GetOrden(Empresa, ValorDefecto, DatosDir(""))
            ElseIf Left(Variable, 3) = "DOC" Then
                ValorDefecto = MainMenu.SharedSubs.SumarTotal("DOCUMENTO", EmpName)
            End If
            oNode.Item("VALOR").InnerText = ValorDefecto
        Next
        Finally
        DB.CloseDB()
        DBPLANC.CloseDB()
        End Try
        Return xmlDoc.InnerXml
    End Function
End Class
