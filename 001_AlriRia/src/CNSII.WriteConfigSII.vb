' Saves a value under the key CAMPO in the SIICG table of a given company path. If no record has
' that key, it adds one; if exactly one does, it updates it in place. If several do, it keeps only
' the last one after sorting by FECHA and renames the key of the others. The table is opened on
' entry and closed in Finally on every path.
Imports System
Imports NSFileControl4
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.HttpResponse
Imports Microsoft.VisualBasic.FileIO
Partial Public Class CNSII
    Public Sub WriteConfigSII(ByVal CAMPO As String, _
                                ByVal ConMemo As String, ByVal VALOR As String, _
                                Optional ByVal FECHA As String = "", Optional ByVal RUTASIICG As String = "")
        Dim NSF As New NSFile("", "", False)
        Dim RecCount As Long
        Dim I As Long

        ' An empty company path falls back to Empresa.
        If RUTASIICG = "" Then RUTASIICG = Empresa
        Try
            Call AlriRia.MainMenu.SharedSubs.OpenTable(NSF, RUTASIICG, "SIICG", DatosDir)
            NSF.Filter("CAMPO =" & CAMPO, 0, 2000000000, "", "")
            NSF.MoveFirst()
            If NSF.RecordCount = 0 Then
                NSF.AddNew()
                NSF.KFIELD(1, 0) = CAMPO
                ' Val(ConMemo) is stored in field 2 and decides where VALOR goes: zero writes
                ' field 3, nonzero writes field 4; for example "1" writes field 4, and text such
                ' as "x" gives 0 and writes field 3.
                NSF.KFIELD(2, 0) = Val(ConMemo)
                If Val(ConMemo) = 0 Then
                    NSF.KFIELD(3, 0) = VALOR
                Else
                    NSF.KFIELD(4, 0) = VALOR
                End If
                ' A blank FECHA, or one that is not a date, is stored as today's date in
                ' dd/MM/yyyy.
                If Trim(FECHA) = "" Then
                    NSF.KFIELD(5, 0) = Format(Now, "dd/MM/yyyy")
                ElseIf IsDate(FECHA) Then
                    NSF.KFIELD(5, 0) = FECHA
                Else
                    NSF.KFIELD(5, 0) = Format(Now, "dd/MM/yyyy")
                End If
                NSF.Update()
            ElseIf NSF.RecordCount = 1 Then
                NSF.Edit()
                NSF.KFIELD(2, 0) = Val(ConMemo)
                If Val(ConMemo) = 0 Then
                    NSF.KFIELD(3, 0) = VALOR
                Else
                    NSF.KFIELD(4, 0) = VALOR
                End If
                If IsDate(FECHA) Then
                    NSF.KFIELD(5, 0) = FECHA
                Else
                    NSF.KFIELD(5, 0) = Format(Now, "dd/MM/yyyy")
                End If
                NSF.Update()
            Else
                RecCount = NSF.RecordCount
                ' Sorting by FECHA makes the last record visited the one kept. With 3 matches,
                ' records 1 and 2 get the key ANULADO, so later CAMPO lookups miss them, and
                ' record 3 gets the new value.
                NSF.Sort("FECHA")
                NSF.MoveFirst()
                Do While Not NSF.Eof
                    I += 1
                    If RecCount <> I Then
                        NSF.Edit()
                        NSF.KFIELD(1, 0) = "ANULADO"
                        NSF.Update()
                    Else
                        NSF.Edit()
                        NSF.KFIELD(2, 0) = Val(ConMemo)
                        If Val(ConMemo) = 0 Then
                            NSF.KFIELD(3, 0) = VALOR
                        Else
                            NSF.KFIELD(4, 0) = VALOR
                        End If
                        NSF.KFIELD(5, 0) = If(IsDate(FECHA), FECHA, Format(Now, "dd/MM/yyyy"))
                        NSF.Update()
                    End If
                    NSF.MoveNext()
                Loop
            End If
        Catch ex As Exception
            ' Rethrowing leaves error handling to the caller, while Finally still closes the
            ' table.
            Throw
        Finally
            NSF.CloseDB()

        End Try
    End Sub


End Class
