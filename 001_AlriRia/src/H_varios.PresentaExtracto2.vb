Imports System.Web.HttpContext
Imports NSValidations
Imports Infragistics.Excel
Imports NSFileControl4
Imports NSFileControl4.NSFile

Partial Class H_varios

    Public Function PresentaExtracto2(ByVal m As Menu) As String
        Dim err As Boolean = False
        Dim allfirst, first As Boolean
        Dim i As Int32
        Dim cta, ctaf, hast, hasa, desd, hasd, lineas, titc As String
        Dim d2 As String = ""
        Dim d3 As String = ""
        Dim dd3 As String = ""
        Dim titd3 As String = ""
        Dim fec3 As String = ""
        Dim asi3 As String = ""
        Dim tdeu, tacr, d2deu, d2acr, totafo, totafa As Double
        cta = m.GetValue(2)
        ctaf = m.GetValue(3)
        hasa = m.GetValue(4)
        hast = m.GetValue(5)
        desd = m.GetValue(6)
        hasd = m.GetValue(7)
        Dim nivel As String = m.HiddenData

        Dim sb As New Text.StringBuilder

        Dim Costo As New NSFile("", "", False)
        Dim Anali As New NSFile("", "", False)
        Dim Planc As New NSFile("", "", False)

        Dim difa, difr As Double

        Dim salq As String = MainMenu.SharedSubs.GlobalConfig("Salida", ConfigDir, User)
        If salq = "" Then salq = "1"

        MainMenu.SharedSubs.OpenTable(Planc, m.Empresa, "Planc", DatosDir)
        MainMenu.SharedSubs.OpenTable(Costo, m.Empresa, "Costo", DatosDir)
        MainMenu.SharedSubs.OpenTable(Anali, m.Empresa, "Anali", DatosDir)

        If nivel <> "0" And m.GetValue(0) <> "1" Then

            Costo.Filter("cuenta >= " & hasa & " and cuenta <= " & hast & " and nivel = " & nivel, 0, 2000000000, "", "")

            Costo.MoveFirst()

            While Not Costo.Eof
                d2 = Costo.KField(2, 0)
                d2deu = 0
                d2acr = 0
                tdeu = 0
                tacr = 0
                first = True
                sb.Append(Costo.KField(1, 0) & vbTab & Costo.KField(2, 0) & vbNewLine)

                With Anali

                    .Filter("cuenta analítica like " & Costo.KField(1, 0).Trim() & "* and Fecha >= " & CStr(CDate(desd)) & " And Fecha <= " & CStr(CDate(hasd)) & " and cuenta contable >= " & cta & " and cuenta contable <= " & ctaf, 0, 2000000000, "", "")
                    .Sort("cuenta contable")

                    While Not .Eof

                        If dd3 <> .KField(2, 0) Then first = True

                        If first Then
                            If dd3 <> "" Then
                                If tdeu <> 0 Or tacr <> 0 Then
                                    sb.Append(vbTab & vbTab & dd3 & vbTab & fec3 & vbTab & asi3 & vbTab & titd3 & vbTab & tdeu & vbTab & tacr & vbNewLine)
                                    d2deu += tdeu
                                    totafo += tdeu
                                    d2acr += tacr
                                    totafa += tacr
                                End If
                                tdeu = 0
                                tacr = 0
                            End If
                            dd3 = .KField(2, 0)
                            Planc.SeekKey(dd3, SeekEnum.adseekfirsteq)
                            If Planc.BookMark > 0 Then
                                titd3 = Planc.KField(2, 0)
                            Else
                                titd3 = ""
                            End If
                            first = False
                            i += 1

                        End If

                        If .KField(5, 0) = "2" Then
                            tacr += CDbl(.KField(6, 0))
                        Else
                            tdeu += CDbl(.KField(6, 0))
                        End If
                        fec3 = .KField(1, 0)
                        asi3 = .KField(3, 0)

                        .MoveNext(True)

                    End While

                End With

                d2deu += tdeu
                totafo += tdeu
                d2acr += tacr
                totafa += tacr

                sb.Append(vbTab & vbTab & dd3 & vbTab & Anali.KField(1, 0) & vbTab & Anali.KField(3, 0) & vbTab & titd3 & vbTab & tdeu & vbTab & tacr & vbNewLine)
                sb.Append(vbTab & vbTab & vbTab & "Total Cuenta" & vbTab & d2deu & vbTab & d2acr & vbNewLine)

                Costo.MoveNext(True)

            End While

            sb.Append(vbTab & vbTab & vbTab & "Total General" & vbTab & totafo & vbTab & totafa & vbNewLine)

            lineas = "36,0,20,5,63,0,3,3"
        Else
            'ORDENADO POR CUENTA CONTABLE

            With Anali
                .Filter("cuenta analítica >= " & hasa & " and cuenta analítica <= " & hast & " and Fecha >= " & CStr(CDate(desd)) & " And Fecha <= " & CStr(CDate(hasd)) & " and cuenta contable >= " & cta & " and cuenta contable <= " & ctaf, 0, 2000000000, "", "")

                If m.GetValue(0) = "1" Then

                    .Sort("cuenta contable+cuenta analítica")
                    .MoveFirst()

                    While Not .Eof
                        If d3 <> .KField(19, 0) Then allfirst = True
                        If dd3 <> .KField(2, 0) Then first = True
                        If first Or allfirst Then
                            i += 1

                            If d3 <> "" Then
                                If tdeu <> 0 Or tacr <> 0 Then
                                    sb.Append(vbTab & vbTab & d3 & vbTab & fec3 & vbTab & asi3 & vbTab & d2 & vbTab & tdeu & vbTab & tacr & vbNewLine)
                                    d2deu += tdeu
                                    totafo += tdeu
                                    d2acr += tacr
                                    totafa += tacr
                                End If
                                tdeu = 0
                                tacr = 0
                            End If
                            d3 = .KField(19, 0)

                            Costo.SeekKey(d3, SeekEnum.adseekfirsteq)
                            If Costo.BookMark > 0 Then
                                d2 = Costo.KField(2, 0)
                            Else
                                d2 = ""
                            End If

                            allfirst = False
                        End If

                        If first Then
                            If i > MaxLines Then
                                err = True
                                Exit While
                            End If
                            If dd3 <> "" Then
                                sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Cuenta" & vbTab & d2deu & vbTab & d2acr & vbNewLine)
                                d2deu = 0
                                d2acr = 0
                            End If

                            dd3 = .KField(2, 0)
                            Planc.SeekKey(dd3, SeekEnum.adseekfirsteq)
                            If Planc.BookMark > 0 Then
                                titd3 = Planc.KField(2, 0)
                            Else
                                titd3 = ""
                            End If
                            sb.Append(dd3 & vbTab & titd3 & vbNewLine)
                            first = False
                        End If


                        If .KField(5, 0) = "2" Then
                            tacr += CDbl(.KField(6, 0))
                        Else
                            tdeu += CDbl(.KField(6, 0))
                        End If
                        fec3 = .KField(1, 0)
                        asi3 = .KField(3, 0)
                        .MoveNext(True)
                    End While

                    sb.Append(vbTab & vbTab & d3 & vbTab & .KField(1, 0) & vbTab & .KField(3, 0) & vbTab & d2 & vbTab & tdeu & vbTab & tacr & vbNewLine)
                    d2deu += tdeu
                    totafo += tdeu
                    d2acr += tacr
                    totafa += tacr

                    sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Cuenta" & vbTab & d2deu & vbTab & d2acr & vbNewLine)

                    sb.Append(vbNewLine)
                    sb.Append(vbNewLine)

                    sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total General" & vbTab & totafo & vbTab & totafa & vbNewLine)

                    If totafo + totafa > 0 Then
                        difa = totafo + totafa
                        difr = 0
                    Else
                        difr = totafo + totafa
                        difa = 0
                    End If

                    sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Diferencia" & vbTab & difa & vbTab & difr & vbNewLine)

                    lineas = "20,0,36,5,63,0,3,3"

                Else

                    .Sort("cuenta analítica+cuenta contable")
                    .MoveFirst()

                    While Not .Eof
                        If d3 <> .KField(19, 0) Then allfirst = True
                        If dd3 <> .KField(2, 0) Then first = True
                        If first Or allfirst Then
                            If dd3 <> "" Then
                                If tdeu <> 0 Or tacr <> 0 Then
                                    sb.Append(vbTab & vbTab & dd3 & vbTab & fec3 & vbTab & asi3 & vbTab & titd3.Trim() & vbTab & tdeu & vbTab & tacr & vbNewLine)
                                    d2deu += tdeu
                                    totafo += tdeu
                                    d2acr += tacr
                                    totafa += tacr
                                End If
                                tdeu = 0
                                tacr = 0
                            End If
                            dd3 = .KField(2, 0)
                            Planc.SeekKey(dd3, SeekEnum.adseekfirsteq)
                            If Planc.BookMark > 0 Then
                                titd3 = Planc.KField(2, 0)
                            Else
                                titd3 = ""
                            End If
                            first = False
                            i += 1
                        End If
                        If allfirst Then
                            If i > MaxLines Then
                                err = True
                                Exit While
                            End If
                            If d3 <> "" Then
                                sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Cuenta" & vbTab & d2deu & vbTab & d2acr & vbNewLine)
                                If d2deu + d2acr > 0 Then
                                    difa = d2deu + d2acr
                                    difr = 0
                                Else
                                    difr = d2deu + d2acr
                                    difa = 0
                                End If
                                sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Diferencia" & vbTab & difa & vbTab & difr & vbNewLine)
                                d2deu = 0
                                d2acr = 0
                            End If

                            d3 = .KField(19, 0)
                            Costo.SeekKey(d3, SeekEnum.adseekfirsteq)
                            If Costo.BookMark > 0 Then
                                d2 = Costo.KField(2, 0)
                            Else
                                d2 = ""
                            End If
                            sb.Append(d3 & vbTab & d2.Trim() & vbNewLine)
                            allfirst = False
                        End If

                        If .KField(5, 0) = "2" Then
                            tacr += CDbl(.KField(6, 0))
                        Else
                            tdeu += CDbl(.KField(6, 0))
                        End If
                        fec3 = .KField(1, 0)
                        asi3 = .KField(3, 0)

                        .MoveNext(True)

                    End While

                    sb.Append(vbTab & vbTab & dd3 & vbTab & Anali.KField(1, 0) & vbTab & Anali.KField(3, 0) & vbTab & titd3 & vbTab & tdeu & vbTab & tacr & vbNewLine)
                    d2deu += tdeu
                    totafo += tdeu
                    d2acr += tacr
                    totafa += tacr

                    sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Cuenta" & vbTab & d2deu & vbTab & d2acr & vbNewLine)
                    If d2deu + d2acr > 0 Then
                        difa = d2deu + d2acr
                        difr = 0
                    Else
                        difr = d2deu + d2acr
                        difa = 0
                    End If

                    sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Diferencia" & vbTab & difa & vbTab & difr & vbNewLine)

                    sb.Append(vbNewLine)
                    sb.Append(vbNewLine)

                    sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total General" & vbTab & totafo & vbTab & totafa & vbNewLine)

                    If totafo + totafa > 0 Then
                        difa = totafo + totafa
                        difr = 0
                    Else
                        difr = totafo + totafa
                        difa = 0
                    End If

                    sb.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Diferencia" & vbTab & difa & vbTab & difr & vbNewLine)

                    lineas = "36,0,20,5,63,0,3,3"

                End If

            End With

        End If

        If err Then sb.Append(vbTab & vbTab & vbTab & "Hay mas datos..." & vbNewLine)

        Planc.CloseDB()
        Costo.CloseDB()
        Anali.CloseDB()

		titc = "Centro de Costo,Titulo,Cuenta,Fecha,Asiento,Título Cuenta,Saldo Deudor,Saldo Acreedor"

		If m.GetValue(0) = "1" Then titc = "Cuenta,Titulo,Centro de Costo,Fecha,Asiento,Título Centro de Costo,Saldo Deudor,Saldo Acreedor"



		Return NSMenus.Present("Centros de Costos", m.Empresa, Date.Today.ToShortDateString(), titc, sb.ToString(), lineas, ConfigDir, User, salq, "00")


    End Function

End Class
