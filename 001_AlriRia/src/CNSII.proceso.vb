' Adds three kinds of helper to the partial class CNSII. The first stores an invoice detail under
' a key in the ELLIBROIVAIGIC collection, replacing any entry already held under that key. The
' second checks a customer name one character at a time and reports the first forbidden character
' through ByRef outputs. The third fills two caller-supplied arrays with two-letter codes. None of
' these methods call each other, and the only state they touch beyond their arguments is
' ELLIBROIVAIGIC.
Imports System.Diagnostics.Eventing.Reader
Imports System.Text
Imports System.Web
Imports System.Web.HttpContext
Imports Newtonsoft.Json

Partial Public Class CNSII


    ''' <summary>
    ''' Stores Detalle under the key Index in ELLIBROIVAIGIC, so the last call for a given key wins.
    ''' </summary>
    Public Sub IMPUESTOADDFACTURA(ByVal Detalle As CNSII.COLIVAIGIC, ByVal Index As String, ByRef Sberrores() As StringBuilder)
        Try
            ' The first attempt is a plain Add; the Catch handles the case where it throws.
            Me.ELLIBROIVAIGIC.Add(Detalle, Index)
        Catch exc As Exception
            ' Only an exception whose HResult equals this exact value takes the replace path. Any
            ' other exception is caught and discarded, and the collection is left as it was before
            ' the call.
            If exc.HResult = -2147024809 Then
                ' Remove has to run before the second Add, or that Add would fail the same way as
                ' the first. Neither call is inside a Try, so an exception here reaches the
                ' caller.
                Me.ELLIBROIVAIGIC.Remove(Index)
                Me.ELLIBROIVAIGIC.Add(Detalle, Index)
                For Each I In Detalle.IMPUESTODETALLES
                Next

            End If
        End Try
    End Sub
    ''' <summary>
    ''' Ignores lasigla and returns the same constant for any input.
    ''' </summary>
    Public Function ElPais(ByVal lasigla As String) As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns True and fills EstadoF and InfoErrorD when it finds the first bad character. If the
    ''' name passes, it returns False and leaves both ByRef arguments exactly as the caller passed
    ''' them, so the caller should set them before calling.
    ''' </summary>
    Public Function CompruebaIlegalesNombreEmitida(ByVal NombreClienteFacturaEmisor As String, ByRef EstadoF As Long, ByRef InfoErrorD As String) As Boolean
        CompruebaIlegalesNombreEmitida = False
        ' The length and the characters both come from the untrimmed string, starting at
        ' position 1, so every character is scanned. Nothing or
        ' empty gives zero iterations and a result of False.
        Dim longitudtexto As Long = Len(NombreClienteFacturaEmisor)
        Dim i As Long
        Dim lladoCarcater As String
        For i = 1 To longitudtexto
            ' Each pass takes one character, so lladoCarcater is never empty inside the loop.
            lladoCarcater = Mid(NombreClienteFacturaEmisor, CInt(i), 1)
            ' Checks happen in three tiers. Allowed characters pass. Characters in the forbidden
            ' list fail. Any other character fails only if its code is below 30 and not 0. A
            ' character in neither list, such as "!" or "=", passes silently.
            Select Case True
                Case InStr(" abcdefghijklmnñopqrstuvwxyzABCDEFGHIJKLMNÑOPQRSTUVWXYZ0123456789/-?:().,'áéíóúüÁÉÍÓÚÜ_", lladoCarcater) > 0
                    ' Setting False here never clears an earlier True, because every True branch
                    ' leaves the loop straight away.
                    CompruebaIlegalesNombreEmitida = False
                Case Else
                    Select Case True
                        ' Example: for "ANA & CO", positions 1 to 4 match the allowed list,
                        ' including the space. Position 5, "&", is in this list, so EstadoF
                        ' becomes 3, the result becomes True, and scanning stops without reaching
                        ' "CO".
                        Case InStr("€@+&¬#~|\%¿¡[]{}¨´*", lladoCarcater) > 0
                            EstadoF = 3
                            CompruebaIlegalesNombreEmitida = True
                            InfoErrorD = "ERROR GRAVE: NOMBRE DE CLIENTE CON CARÁCTERES NO VÁLIDOS. EDITAR EN DATOS DE LA FICHA DEL CLIENTE Y EDITAR LIBRO DE IVA/IGIC CORRESPONDIENTE A ESA FACTURA, REESCRIBIENDO EL NOMBRE DEL CLIENTE."
                            Exit For
                        Case Else
                            ' Tab (9) and line feed (10) are rejected here. Chr(0) and codes 30
                            ' and 31 are allowed through.
                            If Asc(lladoCarcater) < 30 And Asc(lladoCarcater) <> 0 Then
                                EstadoF = 3
                                CompruebaIlegalesNombreEmitida = True
                                InfoErrorD = "ERROR GRAVE: NOMBRE DE CLIENTE CON CARÁCTERES DE CONTROL NO VÁLIDOS. EDITAR EN DATOS DE LA FICHA DEL CLIENTE Y EDITAR LIBRO DE IVA/IGIC CORRESPONDIENTE A ESA FACTURA, REESCRIBIENDO EL NOMBRE DEL CLIENTE."
                                Exit For
                            End If
                    End Select
            End Select
        Next

        ' Returns the value last assigned to the function name. That value is True only if one of
        ' the Exit For branches ran.
        Return CompruebaIlegalesNombreEmitida
    End Function


    ''' <summary>
    ''' Writes into the arrays the caller passes. Arrays are reference types, so passing them ByVal
    ''' still lets the writes reach the caller. Pais needs an upper bound of at least 28 and Mundo
    ''' one of at least 258, or an IndexOutOfRangeException is thrown partway through. Index 0 of
    ''' each array is never written.
    ''' </summary>
    Public Sub Leer_Paises(ByVal Pais() As String, ByVal Mundo() As String)

        ' The slots are 1-based and in alphabetical order. Every non-empty code written to Pais is
        ' also written to Mundo in the same upper case, so a code found in Pais also matches an
        ' entry in Mundo.
        Pais(1) = "AT"
        Pais(2) = "BE"
        Pais(3) = "BG"
        Pais(4) = "CY"
        Pais(5) = "CZ"
        Pais(6) = "DE"
        Pais(7) = "DK"
        Pais(8) = "EE"
        Pais(9) = "ES"
        Pais(10) = "FI"
        Pais(11) = "FR"
        Pais(12) = ""
        Pais(13) = "GR"
        Pais(14) = "HR"
        Pais(15) = "HU"
        Pais(16) = "IE"
        Pais(17) = "IT"
        Pais(18) = "LT"
        Pais(19) = "LU"
        Pais(20) = "LV"
        Pais(21) = "MT"
        Pais(22) = "NL"
        Pais(23) = "PL"
        Pais(24) = "PT"
        Pais(25) = "RO"
        Pais(26) = "SE"
        Pais(27) = "SI"
        Pais(28) = "SK"

        ' Entries 1 to 257 are in alphabetical order when case is ignored.
        Mundo(1) = "AD"
        Mundo(2) = "AE"
        Mundo(3) = "AF"
        Mundo(4) = "AG"
        Mundo(5) = "AI"
        Mundo(6) = "AL"
        Mundo(7) = "AM"
        Mundo(8) = "AN"
        Mundo(9) = "AO"
        Mundo(10) = "AQ"
        Mundo(11) = "AR"
        Mundo(12) = "AS"
        Mundo(13) = "AT"
        Mundo(14) = "AU"
        Mundo(15) = "AW"
        Mundo(16) = "AZ"
        Mundo(17) = "BA"
        Mundo(18) = "bb"
        Mundo(19) = "BD"
        Mundo(20) = "BE"
        Mundo(21) = "BF"
        Mundo(22) = "BG"
        Mundo(23) = "BH"
        Mundo(24) = "BI"
        Mundo(25) = "BJ"
        Mundo(26) = "BM"
        Mundo(27) = "BN"
        Mundo(28) = "BO"
        Mundo(29) = "BQ"
        Mundo(30) = "BR"
        Mundo(31) = "BS"
        Mundo(32) = "BT"
        Mundo(33) = "BV"
        Mundo(34) = "BW"
        Mundo(35) = "By"
        Mundo(36) = "BZ"
        Mundo(37) = "CA"
        Mundo(38) = "CC"
        Mundo(39) = "CD"
        Mundo(40) = "CF"
        Mundo(41) = "CG"
        Mundo(42) = "CH"
        Mundo(43) = "CI"
        Mundo(44) = "CK"
        Mundo(45) = "CL"
        Mundo(46) = "CM"
        Mundo(47) = "CN"
        Mundo(48) = "CO"
        Mundo(49) = "CR"
        Mundo(50) = "CS"
        Mundo(51) = "CU"
        Mundo(52) = "CV"
        Mundo(53) = "CW"
        Mundo(54) = "CX"
        Mundo(55) = "CY"
        Mundo(56) = "CZ"
        Mundo(57) = "DE"
        Mundo(58) = "DJ"
        Mundo(59) = "DK"
        Mundo(60) = "DM"
        Mundo(61) = "DO"
        Mundo(62) = "DZ"
        Mundo(63) = "EC"
        Mundo(64) = "EE"
        Mundo(65) = "EG"
        Mundo(66) = "ER"
        Mundo(67) = "ES"
        Mundo(68) = "ET"
        Mundo(69) = "FI"
        Mundo(70) = "FJ"
        Mundo(71) = "FK"
        Mundo(72) = "FM"
        Mundo(73) = "FO"
        Mundo(74) = "FR"
        Mundo(75) = "GA"
        Mundo(76) = "GB"
        Mundo(77) = "GD"
        Mundo(78) = "GE"
        Mundo(79) = "GG"
        Mundo(80) = "GH"
        Mundo(81) = "GI"
        Mundo(82) = "GL"
        Mundo(83) = "GM"
        Mundo(84) = "GN"
        Mundo(85) = "GP"
        Mundo(86) = "GQ"
        Mundo(87) = "GR"
        Mundo(88) = "GS"
        Mundo(89) = "GT"
        Mundo(90) = "GU"
        Mundo(91) = "GW"
        Mundo(92) = "GY"
        Mundo(93) = "HK"
        Mundo(94) = "HM"
        Mundo(95) = "HN"
        Mundo(96) = "HR"
        Mundo(97) = "HT"
        Mundo(98) = "HU"
        Mundo(99) = "id"
        Mundo(100) = "IE"
        Mundo(101) = "IL"
        Mundo(102) = "IM"
        Mundo(103) = "IN"
        Mundo(104) = "IO"
        Mundo(105) = "IQ"
        Mundo(106) = "IR"
        Mundo(107) = "IS"
        Mundo(108) = "IT"
        Mundo(109) = "JE"
        Mundo(110) = "JM"
        Mundo(111) = "JO"
        Mundo(112) = "JP"
        Mundo(113) = "KE"
        Mundo(114) = "KG"
        Mundo(115) = "KH"
        Mundo(116) = "KI"
        Mundo(117) = "KM"
        Mundo(118) = "KN"
        Mundo(119) = "KP"
        Mundo(120) = "KR"
        Mundo(121) = "KW"
        Mundo(122) = "KY"
        Mundo(123) = "KZ"
        Mundo(124) = "LA"
        Mundo(125) = "LB"
        Mundo(126) = "LC"
        Mundo(127) = "LI"
        Mundo(128) = "LK"
        Mundo(129) = "LR"
        Mundo(130) = "LS"
        Mundo(131) = "LT"
        Mundo(132) = "LU"
        Mundo(133) = "LV"
        Mundo(134) = "LY"
        Mundo(135) = "MA"
        Mundo(136) = "MC"
        Mundo(137) = "MD"
        Mundo(138) = "Me"
        Mundo(139) = "MG"
        Mundo(140) = "MH"
        Mundo(141) = "MK"
        Mundo(142) = "ML"
        Mundo(143) = "MM"
        Mundo(144) = "MN"
        Mundo(145) = "MO"
        Mundo(146) = "MP"
        Mundo(147) = "MQ"
        Mundo(148) = "MR"
        Mundo(149) = "MS"
        Mundo(150) = "MT"
        Mundo(151) = "MU"
        Mundo(152) = "MV"
        Mundo(153) = "MW"
        Mundo(154) = "MX"
        Mundo(155) = "MY"
        Mundo(156) = "MZ"
        Mundo(157) = "NA"
        Mundo(158) = "NC"
        Mundo(159) = "NE"
        Mundo(160) = "NF"
        Mundo(161) = "NG"
        Mundo(162) = "NI"
        Mundo(163) = "NL"
        Mundo(164) = "NO"
        Mundo(165) = "NP"
        Mundo(166) = "NR"
        Mundo(167) = "NU"
        Mundo(168) = "NZ"
        Mundo(169) = "OM"
        Mundo(170) = "PA"
        Mundo(171) = "PE"
        Mundo(172) = "PF"
        Mundo(173) = "PG"
        Mundo(174) = "PH"
        Mundo(175) = "PK"
        Mundo(176) = "PL"
        Mundo(177) = "PM"
        Mundo(178) = "PN"
        Mundo(179) = "PR"
        Mundo(180) = "PS"
        Mundo(181) = "PT"
        Mundo(182) = "PW"
        Mundo(183) = "PY"
        Mundo(184) = "QA"
        Mundo(185) = "QU"
        Mundo(186) = "RE"
        Mundo(187) = "RO"
        Mundo(188) = "RS"
        Mundo(189) = "RU"
        Mundo(190) = "RW"
        Mundo(191) = "SA"
        Mundo(192) = "SB"
        Mundo(193) = "SC"
        Mundo(194) = "SD"
        Mundo(195) = "SE"
        Mundo(196) = "SG"
        Mundo(197) = "SH"
        Mundo(198) = "SI"
        Mundo(199) = "SJ"
        Mundo(200) = "SK"
        Mundo(201) = "SL"
        Mundo(202) = "SM"
        Mundo(203) = "SN"
        Mundo(204) = "SO"
        Mundo(205) = "SR"
        Mundo(206) = "SS"
        Mundo(207) = "ST"
        Mundo(208) = "SV"
        Mundo(209) = "SX"
        Mundo(210) = "SY"
        Mundo(211) = "SZ"
        Mundo(212) = "TC"
        Mundo(213) = "TD"
        Mundo(214) = "TF"
        Mundo(215) = "TG"
        Mundo(216) = "TH"
        Mundo(217) = "TJ"
        Mundo(218) = "TK"
        Mundo(219) = "TL"
        Mundo(220) = "TM"
        Mundo(221) = "TN"
        Mundo(222) = "TO"
        Mundo(223) = "TR"
        Mundo(224) = "TT"
        Mundo(225) = "TV"
        Mundo(226) = "TW"
        Mundo(227) = "TZ"
        Mundo(228) = "UA"
        Mundo(229) = "UG"
        Mundo(230) = "UM"
        Mundo(231) = "US"
        Mundo(232) = "UY"
        Mundo(233) = "UZ"
        Mundo(234) = "VA"
        Mundo(235) = "VC"
        Mundo(236) = "VE"
        Mundo(237) = "VG"
        Mundo(238) = "VI"
        Mundo(239) = "VN"
        Mundo(240) = "VU"
        Mundo(241) = "WF"
        Mundo(242) = "WS"
        Mundo(243) = "XA"
        Mundo(244) = "XB"
        Mundo(245) = "XG"
        Mundo(246) = "XI"
        Mundo(247) = "XN"
        Mundo(248) = "XO"
        Mundo(249) = "XP"
        Mundo(250) = "XR"
        Mundo(251) = "XU"
        Mundo(252) = "XZ"
        Mundo(253) = "YE"
        Mundo(254) = "YT"
        Mundo(255) = "ZA"
        Mundo(256) = "ZM"
        Mundo(257) = "ZW"
        Mundo(258) = "GB"

    End Sub


End Class
