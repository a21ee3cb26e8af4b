' Chooses up to three two-character key codes for an issued record from a letter code, a set of
' Boolean flags and, in one case, a retention amount. The codes come back through three ByRef
' strings that are filled left to right, with blank strings in unused slots. The three Subs of
' CNSII here are independent decision trees with no shared state and no required call order: a
' caller picks one and reads CLAVE0 to CLAVE2 afterwards. In each of them, ERCC1 puts "07" first,
' and ERAV1 puts "05" first or right after it, so those two flags set the ordering.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class CNSII

    ''' <summary>
    ''' Every path assigns all three outputs, so values left from an earlier call are always
    ''' overwritten. When ESIVA1 is True, the retention decides the trailing code: nonzero gives
    ''' "11" and zero gives "12". When ESIVA1 is False, "11" appears whatever the retention is.
    ''' Example: ESIVA1 True, ERCC1 False, ERAV1 True, Letra "K" and retention "0" yield "05", "08",
    ''' "12".
    ''' </summary>
    Sub AsignaClaveREmitida(ByVal Letra As String, ByVal ESIVA1 As Boolean, ByVal LaRetencion1 As String, ByVal EREBUAAOC1 As Boolean, ByVal EROI1 As Boolean, ByVal ERAV1 As Boolean, ByVal EREAGP1 As Boolean, ByVal EREGEIVA1 As Boolean, ByVal EREGEIGIC1 As Boolean, ByVal ERCC1 As Boolean, ByVal ERECM1 As Boolean, ByVal EREPEP1 As Boolean, ByRef CLAVE0 As String, ByRef CLAVE1 As String, ByRef CLAVE2 As String)
        ' The retention arrives as a string, and the later <> 0 tests compare the RoundD result
        ' rather than the raw input, with VB converting the string to a number for the comparison.
        LaRetencion1 = RoundD(LaRetencion1, 2)
        If ESIVA1 = True Then
            If ERCC1 = True And ERAV1 = True Then
                ' InStr returns the 1-based position of Letra inside "CIKY", and any nonzero
                ' position counts as True. Here both branches give the same codes, so Letra does
                ' not change the result when ERCC1 and ERAV1 are both set.
                If InStr(1, "CIKY", Letra) Then
                    CLAVE0 = "07"
                    CLAVE1 = "05"
                    If LaRetencion1 <> 0 Then
                        CLAVE2 = "11"
                    Else
                        CLAVE2 = "12"
                    End If
                Else
                    CLAVE0 = "07"
                    CLAVE1 = "05"
                    If LaRetencion1 <> 0 Then
                        CLAVE2 = "11"
                    Else
                        CLAVE2 = "12"
                    End If
                End If
            Else
                If ERCC1 = True And ERAV1 = False Then
                    ' With ERCC1 alone, a letter from CIKY puts "08" second and any other letter
                    ' puts "01" there; the retention code still fills the third slot.
                    If InStr(1, "CIKY", Letra) Then
                        CLAVE0 = "07"
                        CLAVE1 = "08"
                        If LaRetencion1 <> 0 Then
                            CLAVE2 = "11"
                        Else
                            CLAVE2 = "12"
                        End If
                    Else
                        CLAVE0 = "07"
                        CLAVE1 = "01"
                        If LaRetencion1 <> 0 Then
                            CLAVE2 = "11"
                        Else
                            CLAVE2 = "12"
                        End If
                    End If
                Else
                    If ERCC1 = False And ERAV1 = True Then
                        If InStr(1, "CIKY", Letra) Then
                            CLAVE0 = "05"
                            CLAVE1 = "08"
                            If LaRetencion1 <> 0 Then
                                CLAVE2 = "11"
                            Else
                                CLAVE2 = "12"
                            End If
                        Else
                            CLAVE0 = "05"
                            CLAVE1 = "01"
                            If LaRetencion1 <> 0 Then
                                CLAVE2 = "11"
                            Else
                                CLAVE2 = "12"
                            End If
                        End If
                    Else
                        ' With neither flag set, a CIKY letter leads with "08" and shifts the
                        ' retention code to the second slot; otherwise the retention code stands
                        ' alone in CLAVE0.
                        If InStr(1, "CIKY", Letra) Then
                            CLAVE0 = "08"
                            If LaRetencion1 <> 0 Then
                                CLAVE1 = "11"
                            Else
                                CLAVE1 = "12"
                            End If
                            CLAVE2 = ""
                        Else
                            If LaRetencion1 <> 0 Then
                                CLAVE0 = "11"
                            Else
                                CLAVE0 = "12"
                            End If
                            CLAVE1 = ""
                            CLAVE2 = ""
                        End If
                    End If
                End If
            End If
        Else
            ' Without ESIVA1 the retention is never consulted and "11" is fixed. ERCC1 still leads
            ' with "07", and only ERAV1 decides whether "05" sits between "07" and "11".
            If ERCC1 = True Then
                If ERAV1 = True Then
                    CLAVE0 = "07"
                    CLAVE1 = "05"
                    CLAVE2 = "11"
                Else
                    CLAVE0 = "07"
                    CLAVE1 = "11"
                    CLAVE2 = ""
                End If
            Else
                If ERAV1 = True Then
                    ' EREGEIGIC1 inserts "06" before "11". Otherwise a CIKY letter leaves the
                    ' third slot blank, while any other letter appends "08" after "11".
                    If EREGEIGIC1 = True Then
                        CLAVE0 = "05"
                        CLAVE1 = "06"
                        CLAVE2 = "11"
                    Else
                        If InStr(1, "CIKY", Letra) Then
                            CLAVE0 = "05"
                            CLAVE1 = "11"
                            CLAVE2 = ""
                        Else
                            CLAVE0 = "05"
                            CLAVE1 = "11"
                            CLAVE2 = "08"
                        End If
                    End If
                Else
                    If EREGEIGIC1 = True Then
                        CLAVE0 = "06"
                        CLAVE1 = "11"
                        CLAVE2 = ""
                    Else
                        ' EREPEP1 is reached only when ERCC1, ERAV1 and EREGEIGIC1 are all False,
                        ' so "18" never combines with "07", "05" or "06". With none of these flags
                        ' set, the single code is "11".
                        If EREPEP1 = True Then
                            CLAVE0 = "18"
                            CLAVE1 = "11"
                            CLAVE2 = ""
                        Else
                            CLAVE0 = "11"
                            CLAVE1 = ""
                            CLAVE2 = ""
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The result depends only on ERCC1 and ERAV1, whose four combinations the chained tests cover
    ''' one by one, and "08" appears in every outcome. Each path writes all three outputs.
    ''' </summary>
    Sub AsignaClaveWEmitida(ByVal Letra As String, ByVal ESIVA1 As Boolean, ByVal EREBUAAOC1 As Boolean, ByVal EROI1 As Boolean, ByVal ERAV1 As Boolean, ByVal EREAGP1 As Boolean, ByVal EREGEIVA1 As Boolean, ByVal EREGEIGIC1 As Boolean, ByVal ERCC1 As Boolean, ByVal ERECM1 As Boolean, ByVal EREPEP1 As Boolean, ByRef CLAVE0 As String, ByRef CLAVE1 As String, ByRef CLAVE2 As String)
        'RETENCION IVA DEVOLUCION ANTICIPOS
        If ERCC1 = True And ERAV1 = True Then
            CLAVE0 = "07"
            CLAVE1 = "05"
            CLAVE2 = "08"
        Else
            If ERCC1 = True And ERAV1 = False Then
                CLAVE0 = "07"
                CLAVE1 = "08"
                CLAVE2 = ""
            Else
                If ERCC1 = False And ERAV1 = True Then
                    CLAVE0 = "05"
                    CLAVE1 = "08"
                    CLAVE2 = ""
                Else
                    ' With both flags False, "08" leads and "01" follows; this is the only outcome
                    ' here that contains "01".
                    CLAVE0 = "08"
                    CLAVE1 = "01"
                    CLAVE2 = ""
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Every path assigns all three outputs. Under ESIVA1, a letter from CIKY adds "08", while
    ''' without ESIVA1 it is mostly letters outside CIKY that add "08". ERECM1, read only without
    ''' ESIVA1, appends "17". EREBUAAOC1 adds "03" only when ERECM1 and ERAV1 are both False.
    ''' </summary>
    Sub AsignaClaveYEmitida(ByVal Letra As String, ByVal ESIVA1 As Boolean, ByVal EREBUAAOC1 As Boolean, ByVal EROI1 As Boolean, ByVal ERAV1 As Boolean, ByVal EREAGP1 As Boolean, ByVal EREGEIVA1 As Boolean, ByVal EREGEIGIC1 As Boolean, ByVal ERCC1 As Boolean, ByVal ERECM1 As Boolean, ByVal EREPEP1 As Boolean, ByRef CLAVE0 As String, ByRef CLAVE1 As String, ByRef CLAVE2 As String)
        If ESIVA1 = True Then
            If ERCC1 = True And ERAV1 = True Then
                ' When both ERCC1 and ERAV1 are set, only one slot remains after "07" and "05", so
                ' the letter chooses between "08" and "01" for it.
                If InStr(1, "CIKY", Letra) Then
                    CLAVE0 = "07"
                    CLAVE1 = "05"
                    CLAVE2 = "08"
                Else
                    CLAVE0 = "07"
                    CLAVE1 = "05"
                    CLAVE2 = "01"
                End If
            Else
                If ERCC1 = True And ERAV1 = False Then
                    If InStr(1, "CIKY", Letra) Then
                        CLAVE0 = "07"
                        CLAVE1 = "08"
                        CLAVE2 = "01"
                    Else
                        CLAVE0 = "07"
                        CLAVE1 = "01"
                        CLAVE2 = ""
                    End If
                Else
                    If ERCC1 = False And ERAV1 = True Then
                        If InStr(1, "CIKY", Letra) Then
                            CLAVE0 = "05"
                            CLAVE1 = "08"
                            CLAVE2 = ""
                        Else
                            CLAVE0 = "05"
                            CLAVE1 = "01"
                            CLAVE2 = ""
                        End If
                    Else
                        ' With neither flag set, a CIKY letter gives "08", "01", and any other
                        ' letter gives "01" alone.
                        If InStr(1, "CIKY", Letra) Then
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
        Else
            ' Without ESIVA1, "07" is fixed in CLAVE0 up front, and the inner tests fill only the
            ' other two slots.
            If ERCC1 = True Then
                CLAVE0 = "07"
                If ERAV1 = True Then
                    CLAVE1 = "05"
                    ' ERECM1 takes the last slot with "17" before any letter test; otherwise the
                    ' letter test picks "01" for CIKY letters and "08" for the rest.
                    If ERECM1 = True Then
                        CLAVE2 = "17"
                    Else
                        If InStr(1, "CIKY", Letra) Then
                            CLAVE2 = "01"
                        Else
                            CLAVE2 = "08"
                        End If
                    End If
                Else
                    If ERECM1 = True Then
                        CLAVE1 = "01"
                        CLAVE2 = "17"
                    Else
                        If EREBUAAOC1 = True Then
                            CLAVE1 = "03"
                            CLAVE2 = "01"
                        Else
                            If InStr(1, "CIKY", Letra) Then
                                CLAVE1 = "01"
                                CLAVE2 = ""
                            Else
                                CLAVE1 = "08"
                                CLAVE2 = "01"
                            End If
                        End If
                    End If
                End If
            Else
                ' With ERAV1 alone the letter is not tested: the result is "05", "01", plus "17"
                ' when ERECM1 is set.
                If ERAV1 = True Then
                    CLAVE0 = "05"
                    If ERECM1 = True Then
                        CLAVE1 = "01"
                        CLAVE2 = "17"
                    Else
                        CLAVE1 = "01"
                        CLAVE2 = ""
                    End If
                Else
                    If ERECM1 = True Then
                        ' Example: with ESIVA1, ERCC1 and ERAV1 all False, ERECM1 True and Letra
                        ' "A", the letter is not found in "CIKY", so the result is "08", "01",
                        ' "17".
                        If InStr(1, "CIKY", Letra) Then
                            CLAVE0 = "01"
                            CLAVE1 = "17"
                            CLAVE2 = ""
                        Else
                            CLAVE0 = "08"
                            CLAVE1 = "01"
                            CLAVE2 = "17"
                        End If
                    Else
                        ' "03" comes first when EREBUAAOC1 is set, and the letter test is skipped
                        ' in that case.
                        If EREBUAAOC1 = True Then
                            CLAVE0 = "03"
                            CLAVE1 = "01"
                            CLAVE2 = ""
                        Else
                            If InStr(1, "CIKY", Letra) Then
                                CLAVE0 = "01"
                                CLAVE1 = ""
                                CLAVE2 = ""
                            Else
                                CLAVE0 = "08"
                                CLAVE1 = "01"
                                CLAVE2 = ""
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

End Class
