Option Strict Off
Option Explicit On

Imports System.IO
Imports AlriRia.MainMenu
Imports System.Text
Imports NSFileControl4
Imports Newtonsoft.Json
Imports System.Linq
Imports AlriRia.Main1

Partial Module LgVarios

    Public Function TripleCheck(ByVal LFecha As String, ByVal LAsiento As String, ByVal Busca2 As String, ByVal Busca3 As String, ByVal nsfDD As NSFile, ByVal nsfI As NSFile) As Boolean
        Dim IVa As Double
        Dim aux As Double
        Dim cDconi As String
        Dim auxn As Double
        Dim base1 As Double
        Dim Base2 As Double
        Dim TipoIva As Double
        Dim Df As Double
        Dim DH As Double
        Dim ITlinea As Double
        Dim ConcepReal As String
        Dim Cta As String

        With nsfDD
            .Filter(String.Concat("FECHA =", LFecha, " AND ASIENTO =", LAsiento), 0, 2000000000, "", "")
            .MoveFirst()
            While Not .Eof
                If Left(.KField(2), Len(Busca2)) = Busca2 Then
                    Df = Df + .KField(6)
                End If
                If Left(.KField(2), Len(Busca3)) = Busca3 Then
                    DH = DH + .KField(6)
                End If
                .MoveNext(True)
            End While
        End With

        With nsfI
            .Filter(String.Concat("FECHA CONTABLE =", LFecha, " AND ASIENTO (DOC) CONTABLE =", LAsiento), 0, 2000000000, "", "")
            .MoveFirst()
            If .RecordCount <> 0 Then
                While Not .Eof
                    base1 = .KField(17)
                    Base2 = .KField(18)
                    auxn = .Fields(42)
                    ITlinea = base1 + Base2 + auxn
                    If Trim(.KField(16)) = "" Then
                        TipoIva = 0
                    Else
                        TipoIva = .KField(16)
                    End If
                    If TipoIva <> 0 Then
                        ITlinea = ITlinea * (TipoIva * 0.01)
                    End If
                    Select Case UCase(.KField(10))
                        Case "F", "G", "L", "K"
                            IVa = IVa - RoundD(ITlinea, 2)
                        Case "A", "I"
                            ConcepReal = .KField(1).Trim
                            If Left(ConcepReal, Len(Busca2)) = Busca2 Or Left(ConcepReal, Len(Busca3)) = Busca3 Then
                            Else
                                Exit Select
                            End If
                            IVa = IVa + RoundD(ITlinea, 2)
                        Case Else
                            IVa = IVa + RoundD(ITlinea, 2)
                    End Select
                    .MoveNext(True)
                End While
            End If
        End With

        Dim Encontrada As Boolean

        Encontrada = False

        If Val(TipoIva) <> 0 Then
            aux = RoundD(Df + DH, 2) - RoundD(IVa, 2)
            If RoundD(aux, 2) < 0 Then
                aux = aux * -1
            End If
            If aux <= 0.03 Then Encontrada = True
        Else
            If RoundD(Df + DH, 2) = RoundD(IVa, 2) Then Encontrada = True
        End If

        If Left(Busca2, 3) = "477" Then Df = Df * -1

        If Left(Busca3, 3) = "477" Then DH = DH * -1

        If RoundD(Df + DH, 2) = RoundD(IVa, 2) Then Encontrada = True


        If Encontrada = True Then
            TripleCheck = True
            nsfI.MoveFirst()
            While Not nsfI.Eof
                nsfI.Edit()
                nsfI.KField(19) = "X"
                nsfI.Update()
                nsfI.MoveNext(True)
            End While
            TripleCheck = True
        Else
            ' miro si alguna de las lineas de diario del asiento coincide
            With nsfDD
                .Filter(String.Concat("fecha =", LFecha, " and asiento =", LAsiento), 0, 2000000000, "", "")
                .MoveFirst()
                While Not .Eof()
                    If Left(.KField(2), Len(Busca2)) = Busca2 Then
                        cDconi = .KField(4)
                        Df = .KField(6)
                        If Left(Busca2, 3) = "477" Then Df = Df * -1

                        nsfI.Filter(String.Concat("FECHA CONTABLE =", LFecha, " AND ASIENTO (DOC) CONTABLE =", LAsiento), 0, 2000000000, "", "")
                        nsfI.MoveFirst()
                        IVa = 0
                        While Not nsfI.Eof
                            Cta = nsfI.KField(5).Trim
                            If InStr(cDconi, Cta) Then
                                base1 = nsfI.KField(17)
                                Base2 = nsfI.KField(18)
                                IVa = IVa + base1 + Base2

                                If RoundD(Df, 2) = RoundD(IVa, 2) Then
                                    nsfI.Edit()
                                    nsfI.KField(19) = "X"
                                    nsfI.Update()
                                    TripleCheck = True
                                    Exit Function
                                End If
                            End If
                            nsfI.MoveNext(True)
                        End While
                    End If
                    .MoveNext(True)
                End While
            End With
        End If
    End Function

    Function LeerIdioma(configdir As String) As String
        Dim idiomaact As String
        idiomaact = ""
        Try
            If File.Exists(configdir & "Language.nsf") Then
                idiomaact = File.ReadAllText(configdir & "Language.nsf")
            Else
                idiomaact = "Español.nsi"
            End If
            LeerIdioma = idiomaact
        Catch ex As Exception
            LeerIdioma = "Español.nsi"
        End Try
    End Function

    Public Function CuadroPeriodificacion(Losdatos As String, DATOSDIR As String, LAEMPRESA As String) As String

        Dim PER As New NSFile("", "", False)
        Dim C6L As String
        Dim sb As StringBuilder = New StringBuilder()
        Dim lastndays As Integer = 0
        Dim MesD As Integer = 1
        Dim MesH As Integer = 12
        Dim AnyoD As Integer = 22
        Dim AnyoH As Integer = 22
        Dim DiaD As Integer = 1
        Dim DiaH As Integer = 30
        Dim PerimporteMes As Double = 0
        Dim auxnecesitado As Double = 0
        Dim auxfecha As String = ""
        Dim auximporteClave As Double = 0
        Dim auxBorrar As Boolean = False
        Dim auximporte As Double = 0
        Dim totalacumulado As Double
        Dim dAcicioM As Integer
        Dim LosDatosSplitted() As String
        Dim auxJ As Integer
        Dim auxI As Integer

        LosDatosSplitted = Split(Losdatos, "#")
        Dim MOstrarDetallediario As Boolean = False
        Dim MostrarDetalleApuntes As Boolean = False
        Dim LFecha As String = LosDatosSplitted(1)
        Dim fechatotal As String = LosDatosSplitted(2)
        Dim Concepperiodifica As String = ""
        Dim cuentaperiodifica As String = ""
        Dim cuentaexpansion As String = ""
        Dim importeperiodifica As Double = 0
        Dim descrseguiente As String = ""
        Dim tFechaAuxAUsar As String = ""
        Dim tfechaseguiente As String = ""
        Dim totalacredetallado As Double = 0
        Dim totalacremes As Double = 0

        If LosDatosSplitted(3) = "1" Then MOstrarDetallediario = True
        If LosDatosSplitted(4) = "1" Then MostrarDetalleApuntes = True

        C6L = LosDatosSplitted(0)
        Try
            AlriRia.MainMenu.SharedSubs.OpenTable(PER, LAEMPRESA, "PERIO", DATOSDIR)

            If Not MOstrarDetallediario Then
                PER.Filter("ID =" & C6L, 0, 2000000000, "", "")
            End If
            PER.MoveFirst()
            If PER.RecordCount <> 0 Then
                With PER
                    While Not .Eof()

                        totalacumulado = RoundD(.KField(20), 2)

                        If MostrarDetalleApuntes Then
                            auxBorrar = False

                            tfechaseguiente = Trim(.KField(17))

                            MesD = Month(LFecha)
                            MesH = Month(fechatotal)

                            DiaD = Microsoft.VisualBasic.DateAndTime.Day(LFecha)
                            DiaH = Microsoft.VisualBasic.DateAndTime.Day(fechatotal)

                            If Trim(tfechaseguiente) = "" Or tfechaseguiente = "00/00/00" Then
                                tfechaseguiente = "01/01/01"
                            End If
                            Concepperiodifica = .KField(7)
                            cuentaperiodifica = .KField(50)
                            cuentaexpansion = Trim(.KField(1))
                            Trim(.KField(13))
                            Trim(.KField(12))
                            importeperiodifica = RoundD(.KField(3), 2)
                            descrseguiente = Trim(.KField(1))
                            totalacredetallado = 0

                            'FECHA QUE PASA EL USUARIO
                            AnyoD = Year(LFecha)
                            AnyoH = Year(fechatotal)

                            If Year(.KField(16)) = Year("01/01/" & GetTotal("año", DATOSDIR, LAEMPRESA)) Then
                                If Month(.KField(16)) > MesD Then MesD = Month(.KField(16))
                                If Microsoft.VisualBasic.DateAndTime.Day(.KField(16)) > DiaD Then DiaD = Microsoft.VisualBasic.DateAndTime.Day(.KField(16))
                            Else
                                MesD = Month(LFecha)
                                DiaD = Microsoft.VisualBasic.DateAndTime.Day(LFecha)
                            End If

                            If CDate(.KField(18)) <= CDate(fechatotal) Then
                                MesH = Month(.KField(18))
                            Else
                                If dAcicioM = 0 Then dAcicioM = Month(fechatotal)
                                MesH = dAcicioM
                            End If
                        Else
                            AnyoD = Year(.KField(16))
                            AnyoH = Year(.KField(18))

                            MesD = Month(.KField(16))
                            MesH = Month(.KField(18))


                            lastndays = 0

                            DiaD = Microsoft.VisualBasic.DateAndTime.Day(.KField(16))
                            DiaH = Microsoft.VisualBasic.DateAndTime.Day(.KField(18))
                            auxBorrar = False

                            MesD = 1
                            MesH = 12
                            PerimporteMes = RoundD(.KField(3), 2)

                            'COMO NO MUESTRE EL DETALLE, EXPLICO EL DETALLE
                            sb.Append(.KField(16))
                            sb.Append(vbTab)
                            sb.Append("0")
                            sb.Append(vbTab)
                            sb.Append("0")
                            sb.Append(vbTab)
                            sb.Append(Str(PerimporteMes))
                            sb.Append(vbCr)

                            auxnecesitado = PerimporteMes
                        End If

                        For auxI = AnyoD To AnyoH

                            'Cada año
                            If MostrarDetalleApuntes = False Then
                                'SI NO ES DETALLADO PUEDE HABER CRUCES DE MESES Y DIAS DE DISTINTO AÑOS
                                If auxI = AnyoD Then
                                    If Month(.KField(16)) > MesD Then MesD = Month(.KField(16))
                                    If Microsoft.VisualBasic.DateAndTime.Day(.KField(16)) > DiaD Then DiaD = Microsoft.VisualBasic.DateAndTime.Day(.KField(16))
                                Else
                                    MesD = 1
                                    MesH = 12
                                End If
                                If auxI = AnyoH Then
                                    If Month(.KField(18)) < MesH Then MesH = Month(.KField(18))
                                    DiaH = Microsoft.VisualBasic.DateAndTime.Day(.KField(18))
                                End If
                            End If

                            For auxJ = MesD To MesH
                                lastndays = Main5.getlastday(auxJ, auxI)

                                'AQUI UNA LINEA DE APUNTE
                                auxfecha = Format(lastndays, "00") & "/" & Format(auxJ, "00") & "/" & auxI

                                'SI SE MUESTRA EL DETALLE RECALCULO ALGUNAS VARIABLES
                                If MostrarDetalleApuntes Then

                                    'HEMOS LLEGADO AL MES DE INICIO DEL PERIODO
                                    If auxJ = MesD Then lastndays = lastndays - DiaD + 1

                                    If auxJ = MesH Then
                                        'HEMOS LLEGADO AL MES FINAL, BAJAMOS EL NUMERO DE DIAS DE LA DIFERENCIA ENTRE EL DIA FINAL 
                                        '19/01/22 a 29/02/22
                                        'PARA FEBRERO, QUE SERAN LOS DIAS COMPLETOS, PERO EN MARZO SON LOS DIAS DESDE INICIO A FECHA FINAL
                                        '02/02/22 A 29/03/22
                                        'PARA MARZO NO TIENE DIAS COMPLETOS, ULTIMO MES PARCIAL POR DECIR ALGO

                                        If CDate(.KField(18)) <= CDate(Main5.getlastday(auxJ, auxI) & "/" & Format(auxJ, "00") & "/" & GetTotal("año", DATOSDIR, LAEMPRESA)) Then
                                            DiaH = Microsoft.VisualBasic.DateAndTime.Day(.KField(18))
                                            auxBorrar = True
                                        End If

                                        lastndays = DiaH
                                    End If
                                Else
                                    If auxJ = MesD And auxI = AnyoD Then lastndays = lastndays - DiaD + 1
                                    If auxJ = MesH And auxI = AnyoH Then
                                        'HEMOS LLEGADO AL MES FINAL, BAJAMOS EL NUMERO DE DIAS DE LA DIFERENCIA ENTRE EL DIA FINAL 
                                        '19/01/22 a 29/02/22
                                        'PARA FEBRERO, QUE SERAN LOS DIAS COMPLETOS, PERO EN MARZO SON LOS DIAS DESDE INICIO A FECHA FINAL
                                        '02/02/22 A 29/03/22
                                        'PARA MARZO NO TIENE DIAS COMPLETOS, ULTIMO MES PARCIAL POR DECIR ALGO
                                        lastndays = DiaH
                                        auxBorrar = True
                                        auxfecha = Format(lastndays, "00") & "/" & Format(auxJ, "00") & "/" & auxI
                                    End If
                                End If


                                auximporte = lastndays * totalacumulado
                                auximporte = RoundD(auximporte, 2)

                                'UN PARCIAL ESE IMPORTE TENGO QUE IR ACUMULANDO, ES FUNDAMENTAL
                                If auxBorrar Then
                                    If MostrarDetalleApuntes Then
                                        tFechaAuxAUsar = Format(DiaH, "00") & "/" & Format(auxJ, "00") & "/" & GetTotal("año", DATOSDIR, LAEMPRESA)

                                        totalacredetallado = RoundD(.KField(4), 2)
                                        auximporte = importeperiodifica - totalacremes - totalacredetallado
                                    Else


                                        'CASO NORMAL
                                        If RoundD(auxnecesitado, 2) <> RoundD(auximporte, 2) Then
                                            'PARA MARCHARSE SI SURGE UN PROBLEMA
                                            auximporte = RoundD(.KField(3) - auximporteClave, 2)
                                            auximporteClave = RoundD(.KField(3), 2)
                                            auxnecesitado = 0
                                        Else
                                            auximporteClave = auximporteClave + RoundD(auximporte, 2)
                                            auxnecesitado = auxnecesitado - RoundD(auximporte, 2)
                                            auxnecesitado = RoundD(auxnecesitado, 2)
                                        End If
                                    End If
                                Else
                                    tFechaAuxAUsar = Main5.getlastday(auxJ, auxI) & "/" & Format(auxJ, "00") & "/" & GetTotal("año", DATOSDIR, LAEMPRESA)
                                    auximporteClave = auximporteClave + auximporte
                                    auxnecesitado = auxnecesitado - auximporte
                                    auxnecesitado = RoundD(auxnecesitado, 2)
                                End If


                                totalacremes = totalacremes + auximporte

                                If MostrarDetalleApuntes Then
                                    'CREDITO
                                    sb.Append(Concepperiodifica)
                                    sb.Append(",")
                                    sb.Append(tFechaAuxAUsar)
                                    sb.Append(",")
                                    sb.Append("")
                                    sb.Append(",")
                                    sb.Append("Per. " & Trim(descrseguiente))
                                    sb.Append(",")
                                    sb.Append("1")
                                    sb.Append(",")
                                    sb.Append(Str(auximporte))
                                    sb.Append(",")
                                    sb.Append("1")
                                    sb.Append(",")
                                    sb.Append("001")
                                    sb.Append(",")
                                    sb.Append(cuentaexpansion)
                                    sb.Append(vbCr)

                                    'DEBITO
                                    sb.Append(cuentaperiodifica)
                                    sb.Append(",")
                                    sb.Append(tFechaAuxAUsar)
                                    sb.Append(",")
                                    sb.Append("")
                                    sb.Append(",")
                                    sb.Append("Per. " & Trim(descrseguiente))
                                    sb.Append(",")
                                    sb.Append("2")
                                    sb.Append(",")

                                    sb.Append(Str(auximporte * -1))
                                    sb.Append(",")
                                    sb.Append("1")
                                    sb.Append(",")
                                    sb.Append("001")
                                    sb.Append(",")
                                    sb.Append(cuentaexpansion)
                                    sb.Append(vbCr)
                                    auximporte = 0
                                Else
                                    'NO MUESTRO EN DETALLE ASI QUE DIGO SOLO NUMERO PARTIDA DIARIO MES PARA AÑO

                                    sb.Append(auxfecha)
                                    sb.Append(vbTab)
                                    sb.Append(Str(auximporte))
                                    sb.Append(vbTab)
                                    sb.Append(Str(auximporteClave))
                                    sb.Append(vbTab)
                                    sb.Append(Str(auxnecesitado))
                                    sb.Append(vbCr)
                                End If

                                If auxBorrar Then Exit For
                            Next

                            'EN PRINCIPIO NO TIENE IMPORTANCIA SI HAY MAS DE 3 AÑOS
                            If auxBorrar Then Exit For
                        Next


                        'ACTUALIZAMOS LA PERIODIFICACION CON LAS CIFRAS EJECUTADAS
                        If MostrarDetalleApuntes Then
                            .Edit()
                            .KField(4) = totalacremes + totalacredetallado
                            .KField(5) = RoundD(importeperiodifica - totalacremes - totalacredetallado, 2)
                            .KField(17) = tFechaAuxAUsar
                            .Update()
                        End If

                        auximporteClave = 0
                        auxnecesitado = 0
                        auximporte = 0
                        importeperiodifica = 0
                        totalacremes = 0
                        totalacredetallado = 0
                        .MoveNext(True)
                    End While
                End With
            End If

            Return sb.ToString

        Catch ex As Exception

            Return ""

        Finally
            PER.CloseDB()
        End Try
    End Function

    Public Function BorraPeriodificacion(Losdatos As String, DATOSDIR As String, LAEMPRESA As String) As String

        Dim TR As New NSFile("", "", False)

        Dim sb As StringBuilder = New StringBuilder()

        Dim cdperiodificacion As String

        cdperiodificacion = Losdatos
        Try
            AlriRia.MainMenu.SharedSubs.OpenTable(TR, LAEMPRESA, "PERIO", DATOSDIR)

            With TR
                .Filter("ID =" + cdperiodificacion, 0, 2000000000, "", "")
                .MoveFirst()
                If .RecordCount = 0 Then
                Else
                    .Delete(-1, False)
                End If

            End With
            BorraPeriodificacion = "OK"
        Catch ex As Exception
            BorraPeriodificacion = "Error"
        Finally
            TR.CloseDB()
        End Try
    End Function

    Public Function ListaPeriodificaciones(DATOSDIR As String, LAEMPRESA As String) As String

        Dim Per As New NSFile("", "", False)
        Dim sb As StringBuilder = New StringBuilder()
        Try
            With Per
                AlriRia.MainMenu.SharedSubs.OpenTable(Per, LAEMPRESA, "PERIO", DATOSDIR)
                .MoveFirst()
                While Not .Eof
                    sb.Append(.KField(50) & " " & .KField(1).Trim() & vbTab)
                    .MoveNext(True)
                End While
                .CloseDB()
            End With

            Return sb.ToString

        Catch ex As Exception

            Return "Error"

        Finally

            Per.CloseDB()

        End Try
    End Function

    Public Function GuardaPeriodificaciones(Losdatos As String, DATOSDIR As String, LAEMPRESA As String) As String

        Dim TR As New NSFile("", "", False)
        Dim AS400 As New NSFile("", "", False)

        Dim cDPassiva As String

        Dim auxl As Integer = Main1.GetMaxAux(GetTotal("AUX", DATOSDIR, LAEMPRESA))
        Dim losdatossplitted() As String

        Try

            AlriRia.MainMenu.SharedSubs.OpenTable(TR, LAEMPRESA, "PERIO", DATOSDIR)
            AlriRia.MainMenu.SharedSubs.OpenTable(AS400, LAEMPRESA, "PLANC", DATOSDIR)

            losdatossplitted = Split(Losdatos, "#")

            If losdatossplitted(0) = "" Then

                AS400.Filter("CUENTA = 480* AND NIVEL = 0", 0, 2000000000, "", "")
                AS400.MoveFirst()
                If AS400.RecordCount = 0 Then
                    cDPassiva = Left("4800000000", auxl)
                Else
                    AS400.MoveLast()
                    cDPassiva = Val(AS400.KField(1)) + (1)
                End If
                NoStrict.CrearCta(AS400, cDPassiva, losdatossplitted(1), "0", "")

                With TR
                    .AddNew()
                    .KField(50) = cDPassiva
                End With
            Else
                With TR
                    .Filter("ID =" + losdatossplitted(0), 0, 2000000000, "", "")
                    .MoveFirst()
                    .Edit()
                End With
            End If

            With TR
                .KField(1) = losdatossplitted(1)
                .KField(2) = losdatossplitted(2)
                .KField(12) = losdatossplitted(4)
                .KField(13) = Left(losdatossplitted(3), 3)
                .KField(6) = losdatossplitted(6)
                .KField(7) = losdatossplitted(7)
                .KField(8) = losdatossplitted(8)
                .KField(9) = Left(losdatossplitted(9), 2)
                .KField(10) = losdatossplitted(10)
                .KField(11) = losdatossplitted(11)
                .KField(14) = losdatossplitted(12)
                .KField(34) = losdatossplitted(13)
                .KField(3) = losdatossplitted(14)
                .KField(4) = losdatossplitted(15)
                .KField(5) = losdatossplitted(16)
                .KField(31) = losdatossplitted(18)
                .KField(32) = losdatossplitted(19)
                .KField(33) = losdatossplitted(20)
                .KField(15) = losdatossplitted(22)
                .KField(16) = losdatossplitted(23)
                .KField(17) = losdatossplitted(24)
                .KField(18) = losdatossplitted(25)
                .KField(19) = losdatossplitted(26)
                .KField(20) = losdatossplitted(27)
                .Update()
            End With

            GuardaPeriodificaciones = "OK"

        Catch ex As Exception

            GuardaPeriodificaciones = "Error"

        Finally

            TR.CloseDB()
            AS400.CloseDB()

        End Try

    End Function

    Public Function LeerPeriodificacion(Losdatos As String, DATOSDIR As String, LAEMPRESA As String) As String

        Dim perio As New NSFile("", "", False)
        Dim Cperio As String
        Dim sb As StringBuilder = New StringBuilder()
        Cperio = Losdatos
        Try

            AlriRia.MainMenu.SharedSubs.OpenTable(perio, LAEMPRESA, "PERIO", DATOSDIR)
            With perio
                .Filter("ID =" + Cperio, 0, 2000000000, "", "")
                .MoveFirst()
                While Not .Eof
                    For i As Integer = 1 To .FieldCount - 1
                        sb.Append(.Fields(i))
                        sb.Append("#")
                    Next
                    .MoveNext(True)
                End While
            End With

            LeerPeriodificacion = sb.ToString

        Catch ex As Exception
            LeerPeriodificacion = "Error"
        Finally
            perio.CloseDB()
        End Try

    End Function

End Module
