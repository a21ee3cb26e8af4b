Imports NSFileControl4
Imports System.IO

Public Class ReemplazarWS
    '##############################################################################################
    '################################## PUBLIC DATA ###############################################
    '##############################################################################################
#Region " PUBLIC VARIABLES "
    Public AppPath As String = "", DatosDir As String = "", Menu As AlriRia.Menu
    Public ID As String = ""
    Public UserName As String = ""
    Public Empresa As String = ""
    Private comun As String

#End Region
    '##############################################################################################
    '######################################## New #################################################
    '##############################################################################################
#Region " New "

    Public Sub New()
        comun = Space(2)
    End Sub

#End Region

    '##############################################################################################
    '################################# REEMPLAZAR CANAL 2 #########################################
    '##############################################################################################
#Region " REEMPLAZAR CANAL 2 "
    Public Function ReemplazarCanal2() As String
        Dim ERROR1 As Boolean = True
        If Len(Menu.GetValue(2).Trim) <> 3 Then ERROR1 = False
        If GetTotal("CANALALFA", DatosDir, Menu.Empresa) <> "1" Then
            If Not IsNumeric(Menu.GetValue(2).Trim) Then ERROR1 = False
        End If
        If Not ERROR1 Then
            Return "ERROR Canal erróneo"
        End If

        Dim New_Value = Menu.GetValue(2)
        Dim EXTRA = OpenTable("EXTRA")
        With EXTRA
            .Filter("CANAL = " & Menu.GetValue(1))
            .MoveFirst()
            While Not .Eof
                .Edit()
                .Fields("CANAL") = New_Value
                .Update()
                .MoveNext(True)
            End While
        End With
        EXTRA.CloseDB()
        EXTRA = Nothing
        Return ""
    End Function
#End Region

    '##############################################################################################
    '################################# REEMPLAZAR CUENTA 2 #########################################
    '##############################################################################################
#Region " REEMPLAZAR CUENTA 2 "
    Public Function ReemplazarCuenta2() As String
        Dim New_Value = Menu.GetValue(2)
        Dim EXTRA = OpenTable("EXTRA")
        Dim MANTENER_N_COMPRAS As Boolean
        If InStr(GET_TOTAL("Regimen", Empresa), "VERIFACTU") Then
            MANTENER_N_COMPRAS = True
        End If

        With EXTRA
            Dim SOK = True

            .Filter("Cuenta = " & Menu.GetValue(1))
            .MoveFirst()
            While Not .Eof
                SOK = True
                If MANTENER_N_COMPRAS AndAlso .KField(98).Trim <> "" Then
                    SOK = False
                End If
                If SOK Then
                    .Edit()
                    .Fields("Cuenta") = New_Value
                    .Update()
                End If
                .MoveNext(True)
            End While
        End With
        EXTRA.CloseDB()
        EXTRA = Nothing


        Return Recalculo2(Menu.Empresa, "", "", DatosDir)
    End Function
#End Region

    '##############################################################################################
    '################################## REEMPLAZAR FECHA ##########################################
    '##############################################################################################
#Region " REEMPLAZAR FECHA "
    Public Function ReemplazarFecha() As String
        Dim ERROR1 As String = ""

        Dim New_Value = Menu.GetValue(0)
        If Not IsGoodDate(New_Value, Menu.Empresa, DatosDir) Then
            Return "ERROR Fecha no válida"
        End If
        Dim Datos() As String = Menu.HiddenData.Split(vbTab)
        'optiene las keys fields de la tabla original y la tabla destino

        ERROR1 = ReemplazarCampo("EXTRA", 1, Datos(1), 3, Datos(0), 1, New_Value)
        If ERROR1.StartsWith("ERROR") Then Return ERROR1

        ERROR1 = ReemplazarCampo("IVA01", 21, Datos(1), 8, Datos(0), 21, New_Value)
        If ERROR1.StartsWith("ERROR") Then Return ERROR1


        ERROR1 = ReemplazarCampo("ANALI", 1, Datos(1), 3, Datos(0), 1, New_Value)
        If ERROR1.StartsWith("ERROR") Then Return ERROR1


        ERROR1 = ReemplazarCampo("EFECT", 8, Datos(1), 9, Datos(0), 8, New_Value)
        If ERROR1.StartsWith("ERROR") Then Return ERROR1

        If New_Value.Substring(3, 2) = Datos(1).Substring(3, 2) Then
            Return "OK"
        End If
        Return Recalculo2(Menu.Empresa, "", "", DatosDir)
    End Function
#End Region

    '##############################################################################################
    '################################## REEMPLAZAR ASIENTO ########################################
    '##############################################################################################
#Region " REEMPLAZAR ASIENTO "
    Public Function ReemplazarAsiento() As String
        Dim ERROR1 As String = ""
        Dim New_Value = Menu.GetValue(0)
        Dim Datos() As String = Menu.HiddenData.Split(vbTab)
        'optiene las keys fields de la tabla original y la tabla destino
        ERROR1 = ReemplazarCampo("EXTRA", 1, Datos(1), 3, Datos(0), 3, New_Value)
        If ERROR1.StartsWith("ERROR") Then Return ERROR1

        ERROR1 = ReemplazarCampo("IVA01", 21, Datos(1), 8, Datos(0), 8, New_Value)
        If ERROR1.StartsWith("ERROR") Then Return ERROR1

        ERROR1 = ReemplazarCampo("ANALI", 1, Datos(1), 3, Datos(0), 3, New_Value)
        If ERROR1.StartsWith("ERROR") Then Return ERROR1

        ERROR1 = ReemplazarCampo("EFECT", 8, Datos(1), 9, Datos(0), 9, New_Value)
        If ERROR1.StartsWith("ERROR") Then Return ERROR1

        Return "OK"
    End Function
#End Region
    '##############################################################################################
    '################################## REEMPLAZAR CAMPO ##########################################
    '##############################################################################################
#Region " REEMPLAZAR FECHA "
    Public Function ReemplazarCampo(ByVal Tabla As String, ByVal FechaKField As Integer, ByVal Fecha As String, ByVal AsientoKField As Integer, ByVal Asiento As String, ByVal ReemplazarKfield As Integer, ByVal ValorNuevo As String) As String
        Dim DB = OpenTable(Tabla)
        Try
            With DB
                .Filter(.FieldName(.GetKeyField(FechaKField)) & "=" & Fecha & " and " & .FieldName(.GetKeyField(AsientoKField)) & " = " & Asiento)
                .MoveFirst()
                While Not .Eof
                    .Edit()
                    .KField(ReemplazarKfield) = ValorNuevo
                    .Update()
                    .MoveNext(True)
                End While
            End With
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            DB.CloseDB()
        End Try
        Return ""
    End Function

#End Region

    '##############################################################################################
    '######################################## OPEN DB #############################################
    '##############################################################################################
#Region "Open DB"
    Private Function OpenTable(ByVal Table As String) As NSFile
        If comun.Trim = "" Then
            Dim iFileNo = FreeFile()
            If Empresa = "" Or Trim(UCase(Empresa)) = ".NST" Then Err.Raise(50500, , "Me.Empresa no existe ")
            If InStr(Empresa, "\") = 0 Then Empresa = DatosDir & Empresa
            If InStr(UCase(Empresa), ".NST") = 0 Then Empresa = Empresa & ".NST"
            If Not File.Exists(Empresa) Then Err.Raise(50500, , "Me.Empresa no existe ")
            FileOpen(iFileNo, Empresa, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared) : FileGet(iFileNo, comun, 1) : FileClose(iFileNo)
        End If
        If comun = "" Then Err.Raise(50501, , "La Empresa " & Empresa & " no tiene numero de Me.Empresa")
        Dim DB As New NSFile("", "", False)
        DB.OpenFile(DatosDir & Table & comun & ".nsd", System.Reflection.Assembly.GetExecutingAssembly())
        DB.MoveFirst()
        Return DB
    End Function
#End Region

End Class
