' Works out the three key codes of an issued record (CLAVE0, CLAVE1, CLAVE2) from its operation
' codes and a set of regime flags, and writes them back through ByRef parameters.
' AsignarClavesTrascendentales is the entry point. It picks which operation code governs, then
' either sets fixed keys itself or hands off to AsignaClaveGeneralEmitida, AsignaClaveMEmitida or
' the Y, W and R variants. The helpers take the flags as arguments, but the entry point feeds them
' from the class's own EsIVA and ER... members, so those members must be set before it is called.
' All methods here are Subs, so results travel only through the three ByRef strings.
Imports System.Web.HttpServerUtility
Imports System.Data.OleDb
Imports System.Web.UI.Page
Imports Syncfusion.XlsIO

Partial Public Class CNSII

    ''' <summary>
    ''' Walks a fixed decision tree over the regime flags and writes one key set. Precedence from
    ''' the top is IVA or not, then ERCC1, then ERAV1, then the remaining flags in the order tested.
    ''' The first True flag on the path decides, and later flags are not consulted. Example: ESIVA1
    ''' True, ERCC1 True, ERAV1 False and EREBUAAOC1 True give 07/03/01. The Catch discards any
    ''' exception, so a failure leaves the outputs as the caller passed them or as far as they were
    ''' assigned.
    ''' </summary>
    Public Sub AsignaClaveGeneralEmitida(ByVal Letra As String, ByVal ESIVA1 As Boolean, ByVal EREBUAAOC1 As Boolean, ByVal EROI1 As Boolean, ByVal ERAV1 As Boolean, ByVal EREAGP1 As Boolean, ByVal EREGEIVA1 As Boolean, ByVal EREGEIGIC1 As Boolean, ByVal ERCC1 As Boolean, ByVal ERECM1 As Boolean, ByVal EREPEP1 As Boolean, ByRef CLAVE0 As String, ByRef CLAVE1 As String, ByRef CLAVE2 As String)

        'SACAMOS LAS CLAVES POR DEFAULT DE EMITIDAS EN BASE AL REGIMEN

        'ESTOY HACIENDOLE PARA QUE ME DEVUELVA SOLO LAS EMITIDAS GENERALES

        Try

            ' In the IVA half every leaf assigns all three outputs, so no value passed in by the
            ' caller survives. Empty strings mark unused positions.
            If ESIVA1 = True Then
                'ES IVA

                If ERCC1 = True Then
                    'ES RETENEDORA

                    If ERAV1 = True Then
                        'ES AGENTE DE RETENCION DE AV

                        CLAVE0 = "07"
                        CLAVE1 = "05"
                        CLAVE2 = "01"
                    Else
                        'NO ES AGENTE DE RETENCIÓN DE AV

                        If EREBUAAOC1 = True Then
                            '?ES BUAYOC?

                            CLAVE0 = "07"
                            CLAVE1 = "03"
                            CLAVE2 = "01"
                        Else
                            'NO ES BUAYOC

                            CLAVE0 = "07"
                            CLAVE1 = "01"
                            CLAVE2 = ""
                        End If
                    End If
                Else
                    'NO ES RETENEDORA

                    If ERAV1 = True Then
                        'ES AGENTE DE PERCEPCION

                        If EREGEIVA1 = True Then
                            'ES REGEIVA 

                            CLAVE0 = "05"
                            CLAVE1 = "06"
                            CLAVE2 = "01"
                        Else
                            'NO ES REGEIVA

                            If InStr(1, "CIKY", Letra) <> 0 Then
                                'AGENTE - NO REGEIVA - NO RETENEDORA

                                CLAVE0 = "05"
                                CLAVE1 = "08"
                                CLAVE2 = "01"
                            Else
                                ' When Letra is not found in CIKY, the agent keeps 05 with 01 as
                                ' second key. A listed letter instead gets 05/08/01.
                                CLAVE0 = "05"
                                CLAVE1 = "01"
                                CLAVE2 = ""
                            End If
                        End If
                    Else
                        'NO ES AGENTE DE PERCEPCION

                        If EREBUAAOC1 = True Then
                            'ES BUAYOC

                            CLAVE0 = "03"
                            CLAVE1 = ""
                            CLAVE2 = ""
                        Else
                            'NO ES BUAYOC

                            If EREGEIVA1 = True Then
                                'ES REGEIVA

                                CLAVE0 = "06"
                                CLAVE1 = ""
                                CLAVE2 = ""

                            Else
                                'NO ES REGEIVA

                                If EROI1 = True Then
                                    CLAVE0 = "04"
                                    CLAVE1 = ""
                                    CLAVE2 = ""
                                Else
                                    ' InStr returns the 1-based position of Letra inside CIKY, or
                                    ' 0 if it is absent. So a letter such as K (position 3) yields
                                    ' 08/01, and a letter such as A yields 01 alone. The test is a
                                    ' substring match, so a multi-character Letra such as IK also
                                    ' counts.
                                    If InStr(1, "CIKY", Letra) <> 0 Then
                                        'CLAVES PARA OTROS LIBROS

                                        CLAVE0 = "08"
                                        CLAVE1 = "01"
                                        CLAVE2 = ""
                                    Else
                                        CLAVE0 = "01"
                                        CLAVE1 = ""
                                        CLAVE2 = ""
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                'NO ES IVA
                If ERCC1 = True Then
                    'ES RETENEDORA

                    CLAVE0 = "07"

                    ' For a non-IVA retenedora, CLAVE0 is fixed at 07 before branching, and each
                    ' sub-branch below sets both CLAVE1 and CLAVE2, so all three outputs are
                    ' written here.
                    If ERAV1 = True Then
                        'ES PERCEPTOR DE AV

                        CLAVE1 = "05"

                        ' When ERAV1 is set, ERECM1 decides the third key: 17 instead of 01. For
                        ' example, ERCC1, ERAV1 and ERECM1 all True give 07/05/17.
                        If ERECM1 = True Then
                            'ES RECYCLE

                            CLAVE2 = "17"
                        Else
                            'NO ES RECYCLE

                            CLAVE2 = "01"
                        End If
                    Else
                        ' Without ERAV1, ERECM1 is checked before EREBUAAOC1, so a record flagged
                        ' both ways gets 07/01/17, not 07/03/01.
                        If ERECM1 = True Then
                            'ES RECYCLE

                            CLAVE1 = "01"

                            CLAVE2 = "17"
                        Else
                            'NO ES RECYCLE

                            If EREBUAAOC1 = True Then
                                'ES BUAYOC

                                CLAVE1 = "03"
                                CLAVE2 = "01"
                            Else
                                'NO ES BUAYOC

                                CLAVE1 = "01"
                                CLAVE2 = ""
                            End If
                        End If
                    End If
                Else
                    'NO ES RETENEDORA

                    If ERAV1 = True Then
                        'ES PERCEPTOR DE AV

                        CLAVE0 = "05"

                        ' For a non-IVA perceptor without retention, the first two keys are 05/01
                        ' on both branches, and ERECM1 only adds 17 as the third.
                        If ERECM1 = True Then
                            'ES RECYCLE

                            CLAVE1 = "01"
                            CLAVE2 = "17"

                        Else
                            'NO ES RECYCLE

                            CLAVE1 = "01"
                            CLAVE2 = ""
                        End If
                    Else
                        'NO ES PERCEPTOR

                        If EREPEP1 = True Then
                            'ES PARTICIPER O EXPLOTADOR DE PETROLEO

                            If ERECM1 = True Then
                                'ES RECYCLE

                                CLAVE0 = "18"
                                CLAVE1 = "17"
                                CLAVE2 = ""
                            Else
                                'NO ES RECYCLE

                                CLAVE0 = "19"
                                CLAVE1 = ""
                                CLAVE2 = ""
                            End If
                        Else
                            ' Reached only when ERCC1, ERAV1 and EREPEP1 are all False. ERECM1
                            ' again takes precedence and gives 01/17. After it the order is
                            ' EREBUAAOC1, then EROI1, then EREGEIGIC1.
                            If ERECM1 = True Then
                                'ES RECYCLE

                                CLAVE0 = "01"
                                CLAVE1 = "17"
                                CLAVE2 = ""
                            Else
                                If EREBUAAOC1 = True Then
                                    'ES BUAYOC

                                    CLAVE0 = "03"
                                    CLAVE1 = "01"
                                    CLAVE2 = ""
                                Else
                                    If EROI1 = True Then
                                        CLAVE0 = "04"
                                        CLAVE1 = ""
                                        CLAVE2 = ""
                                    Else
                                        ' The non-IVA side uses EREGEIGIC1 for key 06, where the
                                        ' IVA half uses EREGEIVA1. EREGEIVA1 is not read anywhere
                                        ' on the non-IVA side.
                                        If EREGEIGIC1 = True Then
                                            CLAVE0 = "06"
                                            CLAVE1 = ""
                                            CLAVE2 = ""
                                        Else
                                            'NO ES BUAYOC

                                            If InStr(1, "CIKY", Letra) <> 0 Then
                                                'REGIMEN PARA OTROS LIBROS

                                                CLAVE0 = "01"
                                                CLAVE1 = ""
                                                CLAVE2 = ""
                                            Else
                                                ' Here the CIKY test pairs the opposite way from the
                                                ' IVA half: a listed letter gives 01 alone and any
                                                ' other letter gives 08/01. For example, with all
                                                ' flags False and Letra C, the result is 08/01 under
                                                ' IVA but 01 under non-IVA.
                                                CLAVE0 = "08"
                                                CLAVE1 = "01"
                                                CLAVE2 = ""
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        Catch ex As Exception


        End Try
    End Sub
    ''' <summary>
    ''' Agricultural variant with a shorter tree. Every path places 15 in either the first or second
    ''' key. When a key precedes it, that key is 07 for ERCC1, 06 for the regime flag, or 18 for
    ''' EREPEP1. Only ESIVA1, ERCC1, EREGEIVA1, EREGEIGIC1 and EREPEP1 are read. There is no Try
    ''' here, so an exception reaches the caller.
    ''' </summary>
    Public Sub AsignaClaveMEmitida(ByVal Letra As String, ByVal ESIVA1 As Boolean, ByVal EREBUAAOC1 As Boolean, ByVal EROI1 As Boolean, ByVal ERAV1 As Boolean, ByVal EREAGP1 As Boolean, ByVal EREGEIVA1 As Boolean, ByVal EREGEIGIC1 As Boolean, ByVal ERCC1 As Boolean, ByVal ERECM1 As Boolean, ByVal EREPEP1 As Boolean, ByRef CLAVE0 As String, ByRef CLAVE1 As String, ByRef CLAVE2 As String)

        'DEVUELVE LAS CLAVES EMITIDAS PARA LAS COMERCIALIZACIONES AGROPECUARIAS

        If ESIVA1 = True Then
            'ES IVA

            If ERCC1 = True Then
                'ES RETENEDOR

                CLAVE0 = "07"
                CLAVE1 = "15"
                CLAVE2 = ""
            Else
                'NO ES RETENEDOR
                If EREGEIVA1 = True Then
                    'ES REGEIVA

                    CLAVE0 = "06"
                    CLAVE1 = "15"
                    CLAVE2 = ""
                Else
                    'NO ES REGEIVA
                    CLAVE0 = "15"
                    CLAVE1 = ""
                    CLAVE2 = ""
                End If
            End If
        Else
            ' On the non-IVA side ERCC1 wins over EREGEIGIC1, which wins over EREPEP1. For
            ' example, ERCC1 False, EREGEIGIC1 False and EREPEP1 True give 18/15.
            If ERCC1 = True Then
                'ES RETENEDOR

                CLAVE0 = "07"
                CLAVE1 = "15"
                CLAVE2 = ""
            Else
                'NO ES RETENEDOR
                If EREGEIGIC1 = True Then
                    'ES REGEIGC

                    CLAVE0 = "06"
                    CLAVE1 = "15"
                    CLAVE2 = ""
                Else
                    If EREPEP1 = True Then
                        'ES PARTICIPE O EXPLOTADOR DE PETROLEO

                        CLAVE0 = "18"
                        CLAVE1 = "15"
                        CLAVE2 = ""
                    Else
                        CLAVE0 = "15"
                        CLAVE1 = ""
                        CLAVE2 = ""
                    End If
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' The regime flags are not parameters. The delegating calls read the class's EsIVA and ER...
    ''' members, except R and RG, which pass fixed values for most of them. Every branch writes the
    ''' outputs through ByRef, except NI, which leaves them untouched.
    ''' </summary>
    Public Sub AsignarClavesTrascendentales(ByVal LETRALIBRO As String, ByVal CLAVEOPERACION1 As String, ByVal CLAVEOPERACION2 As String, ByRef CLAVE0 As String, ByRef CLAVE1 As String, ByRef CLAVE2 As String)

        ' The second operation code governs only when the first is empty and the second is not.
        ' When both are empty, the first-code Select handles the record through its "" case.
        If CLAVEOPERACION1 = "" And CLAVEOPERACION2 <> "" Then
            Select Case CLAVEOPERACION2
                ' These codes and Case Else reach the same general call. Only X5 and Y are routed
                ' differently when the second code governs.
                Case "ND", "OT", "X1", "X2", "X4", "X6", "X7", "X8"
                    AsignaClaveGeneralEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)
                Case "X5"

                    AsignaClaveGeneralEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)

                    '[20171010]

                    ' Obligatorio el codigo 19 en la columna 2 cuando el codigo
                    ' en la columna 1 es 01 y cuando el comprobante es aliquota "x 5" 

                    ' MODO ACTUAL FORZADO PORQUE ANTERIORMENTE CUANDO OCURRIA UN RECARGO DE OBLIGACIONES INDIRECTAS SE MANDABA UNA CLAVE RARA QUE
                    '  QUE NO EXISTIA EN EL SISTEMA

                    If EsIVA = False Then
                        ' For non-IVA X5, the result is forced to 01 with 19 as second key. If the
                        ' general tree already gave 01, only CLAVE1 changes and CLAVE2 is kept, so
                        ' 01/17/"" becomes 01/19/"". Otherwise all three are replaced, so 07/01/""
                        ' becomes 01/19/"". IVA records keep the general result unchanged.
                        If CLAVE0 = "01" Then
                            CLAVE1 = "19"
                        Else
                            CLAVE0 = "01"
                            CLAVE1 = "19"
                            CLAVE2 = ""
                        End If
                    End If

                    '[FIN 20171010]

                Case "Y"
                    ' Y from the second code delegates with the same class flags as the first-code
                    ' Y case below.
                    AsignaClaveYEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)
                Case Else
                    AsignaClaveGeneralEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)
            End Select
        Else
            ' Dispatch on the first code. Every Case ends with Exit Sub, so nothing after the
            ' Select runs.
            Select Case CLAVEOPERACION1
                'CLAVE SIMPLE
                Case "", " ", "0", "A", "B", "C", "D1", "D2", "D3", "D4", "D5", "D", "DA", "DE", "DI", "ED", "EJ", "ER", "F", "G", "I", "IA", "IB", "II", "IE", "J", "K", "KS", "L", "LP", "O", "OA", "OE", "OI", "OT", "RD", "S", "S1", "S2", "S3", "S4", "S5", "U", "V", "X1", "X2", "X4", "X6", "X7", "X8", "Y1", "EI"
                    'ESTAS SON SIMPLES

                    AsignaClaveGeneralEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)
                    Exit Sub

                ' Fixed-key codes such as OB and DB ignore every regime flag, including EsIVA, and
                ' produce the same triple every time.
                Case "OB", "DB"
                    'ESTAS SON DOBLES

                    CLAVE0 = "02"
                    CLAVE1 = ""
                    CLAVE2 = ""
                    Exit Sub

                ' E and JE give the pair 01/02 whatever the flags are.
                Case "E", "JE" 'AGREGUE EL JE 
                    'ESTAS SON DOBLES POR RESTA

                    CLAVE0 = "01"
                    CLAVE1 = "02"
                    CLAVE2 = ""
                    Exit Sub

                Case "H"
                    'ES DOBLE

                    CLAVE0 = "04"
                    CLAVE1 = ""
                    CLAVE2 = ""
                    Exit Sub

                ' M is the only code routed to the agricultural tree.
                Case "M"

                    'SOLO ESTA ES PARA AGRO
                    'SELECCIONA ENTRE LA CLAVE SIMPLE O LA DOBLE PARA AGRO

                    AsignaClaveMEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)

                    Exit Sub

                Case "N"

                    ' N reads only ERCC. With retention, 07 comes ahead of 09; otherwise 09 stands
                    ' alone.
                    If ERCC = True Then
                        'ES RETENEDOR

                        CLAVE0 = "07"
                        CLAVE1 = "09"
                        CLAVE2 = ""
                    Else
                        'NO ES RETENEDOR

                        CLAVE0 = "09"
                        CLAVE1 = ""
                        CLAVE2 = ""
                    End If

                    Exit Sub

                Case "NI"

                    ' NI returns without assigning anything, so the caller's own values for
                    ' CLAVE0, CLAVE1 and CLAVE2 come back unchanged.
                    Exit Sub

                Case "P", "PI", "PS"

                    CLAVE0 = "02"
                    CLAVE1 = ""
                    CLAVE2 = ""

                    Exit Sub

                Case "Q", "QA"
                    'BUAQUI

                    If ERCC = True Then
                        'ES RETENEDOR

                        CLAVE0 = "07"
                        CLAVE1 = "03"
                        CLAVE2 = "01"
                    Else
                        ' Both branches assign 03/01/"", so for Q and QA EREBUAAOC has no effect
                        ' on the result. Only ERCC changes it, to 07/03/01.
                        If EREBUAAOC = True Then
                            'ES BUAYOC

                            CLAVE0 = "03"
                            CLAVE1 = "01"
                            CLAVE2 = ""
                        Else
                            'NO ES BUAYOC
                            CLAVE0 = "03"
                            CLAVE1 = "01"
                            CLAVE2 = ""
                        End If
                    End If

                    Exit Sub

                ' R and DR delegate to the R variant with the letter and EsIVA. They pass 0 and
                ' False for the remaining arguments instead of the class flags.
                Case "R", "DR"
                    'ESTO ES REGIMEN
                    AsignaClaveREmitida(LETRALIBRO, EsIVA, 0, False, False, False, False, False, False, False, False, False, CLAVE0, CLAVE1, CLAVE2)
                    Exit Sub

                ' RG uses the general tree with every regime flag False, so only EsIVA and the
                ' letter matter. Example: EsIVA True with letter A gives 01/""/"", because A is
                ' not in CIKY. EsIVA False with letter A gives 08/01/"".
                Case "RG"
                    'ESTO ES REGIMEN GANADERO

                    AsignaClaveGeneralEmitida(LETRALIBRO, EsIVA, False, False, False, False, False, False, False, False, False, CLAVE0, CLAVE1, CLAVE2)
                    Exit Sub


                ' T maps to 10 alone, whatever the flags are.
                Case "T"

                    CLAVE0 = "10"
                    CLAVE1 = ""
                    CLAVE2 = ""

                    Exit Sub

                ' W delegates to its own variant, passing the class flags.
                Case "W"

                    AsignaClaveWEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)
                    Exit Sub

                ' Applies the same forced 01/19 rule for non-IVA records as the X5 case on the
                ' second-code side.
                Case "X5"
                    AsignaClaveGeneralEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)

                    '[20171010]

                    ' Obligatorio el codigo 19 en la columna 2 cuando el codigo
                    ' en la columna 1 es 01 y cuando el comprobante es aliquota "x 5" 

                    ' MODO ACTUAL FORZADO PORQUE ANTERIORMENTE CUANDO OCURRIA UN RECARGO DE OBLIGACIONES INDIRECTAS SE MANDABA UNA CLAVE RARA QUE
                    '  QUE NO EXISTIA EN EL SISTEMA

                    If EsIVA = False Then
                        If CLAVE0 = "01" Then
                            CLAVE1 = "19"
                        Else
                            CLAVE0 = "01"
                            CLAVE1 = "19"
                            CLAVE2 = ""
                        End If
                    End If

                    '[FIN 20171010]

                    Exit Sub
                Case "Y"
                    AsignaClaveYEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)

                    Exit Sub

                ' OP and ON give 17 alone, independent of every flag.
                Case "OP", "ON"

                    'HACIENDA
                    CLAVE0 = "17"
                    CLAVE1 = ""
                    CLAVE2 = ""
                    Exit Sub

                ' Any code not listed above falls back to the general tree with the class flags,
                ' the same result the simple codes get.
                Case Else
                    'POR LAS DUDAS

                    AsignaClaveGeneralEmitida(LETRALIBRO, EsIVA, EREBUAAOC, EROI, ERAV, EREAGP, EREGEIVA, EREGEIGIC, ERCC, ERECM, EREPEP, CLAVE0, CLAVE1, CLAVE2)
                    Exit Sub
            End Select
        End If

    End Sub

End Class
