Imports Infragistics.Excel
Imports Newtonsoft.Json
Imports System.Text

Partial Public Class CNSII
#Region "FUNCION ASIGNACION DE ARRENDAMIENTOS EMITIDAS"
    Public Sub AsignarArrendamientosEmitidas(ByVal COLEM As Object, ByVal COLEMDET As Object, _
                                        ByVal TRANSDET As Object, _
                                        ByVal CLAVEOPERACION1 As String, ByVal CLAVEOPERACION2 As String, _
                                        ByVal InfoErrorBase As String, _
                                        ByRef Sberrores() As System.Text.StringBuilder, ByRef InfoErrorDet As String)
        Dim wobj As Object = New DETARRENDAMIENTO() 'Objeto auxiliar para parsear los COLEMDET

        'Fase 1: Escribimos los arrendamientos en la colección de facturas emitidas
        If InStr(TRANSDET.IVAFACTURARECTDUA, "|") Then
            ' The data holds situation and cadastral reference pairs separated by pipes. Text with
            ' no pipe is reported as an error.
            Dim wAux As String() = Split(TRANSDET.IVAFACTURARECTDUA, "|")
            Dim ii As Long
            If UBound(wAux) = 1 Or UBound(wAux) = 2 Then
                ' Val gives 0 when the situation text is not numeric.
                wobj.DETALLEINMUEBLESITUACIONINMUEBLE = Val(wAux(0))
                wobj.DETALLEINMUEBLEREFERENCIACATASTRAL = Trim(wAux(1))
                COLEM.COLEM30FACTURAEXPEDIDADETALLEDATOSINMUEBLE.Add(wobj)
            ElseIf UBound(wAux) >= 3 Then
                wobj.DETALLEINMUEBLESITUACIONINMUEBLE = Val(wAux(0))
                wobj.DETALLEINMUEBLEREFERENCIACATASTRAL = Trim(wAux(1))
                COLEM.COLEM30FACTURAEXPEDIDADETALLEDATOSINMUEBLE.Add(wobj)
                ' Extra pairs start at index 3 and step by 2, with index 2 skipped. With UBound 6
                ' this reads pairs (3,4) and (5,6). Stopping at UBound - 1 keeps ii + 1 within the
                ' array.
                For ii = 3 To UBound(wAux) - 1 Step 2
                    wobj = New DETARRENDAMIENTO
                    wobj.DETALLEINMUEBLESITUACIONINMUEBLE = Val(wAux(ii))
                    wobj.DETALLEINMUEBLEREFERENCIACATASTRAL = Trim(wAux(ii + 1))
                    COLEM.COLEM30FACTURAEXPEDIDADETALLEDATOSINMUEBLE.Add(wobj)
                Next
            End If
        Else 'Si no encontramos la ref catastral emitimos error en la factura de arrendamiento
            InfoErrorDet = "ERROR: LA FACTURA DE ARRENDAMIENTO NO TIENE ASIGNADA REFERENCIAS CATASTRALES, HACIENDA LA DENEGARÁ" & vbCrLf
            Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
            ' State 3 is the highest incident state that this module sets.
            COLEM.COLEM00ESTADOFACTURA = 3
        End If

    End Sub
#End Region
#Region "FUNCION Para Asignar la Clave trascendental  en la factura dentro de la Emitidas"
    ''' <summary>
    ''' Merges one line's keys into the invoice keys. The F arguments are ByRef so they build up
    ''' across calls.
    ''' </summary>
    Public Sub AsignarClavesTrascendentalesFinal(ByVal COLEM As Object, _
                                                ByRef Sberrores() As System.Text.StringBuilder, _
                                                ByRef CREOT0F As String, ByRef CREOT1F As String, ByRef CREOT2F As String, _
                                                ByRef CREOT0 As String, ByRef CREOT1 As String, ByRef CREOT2 As String, _
                                                ByRef InfoErrorBase As String, ByRef InfoErrorDet As String)

        ' The first key found for the invoice is taken with both of its additional keys.
        If CREOT0F = "" And CREOT0 <> "" Then
            CREOT0F = CREOT0
            CREOT1F = CREOT1
            CREOT2F = CREOT2
        ElseIf CREOT0F = "01" And CREOT0 = "01" Then
            ' While both are the general 01 regime, only empty additional slots are filled, so
            ' earlier ones are kept.
            If CREOT1F = "" And CREOT1 <> "" Then CREOT1F = CREOT1
            If CREOT2F = "" And CREOT2 <> "" Then CREOT2F = CREOT2
        ElseIf CREOT0F = "01" And CREOT0 <> "01" Then
            ' The general 01 regime always gives way to any specific regime, along with its
            ' additional keys.
            CREOT0F = CREOT0
            CREOT1F = CREOT1
            CREOT2F = CREOT2
        ElseIf CREOT0F = CREOT0 Then 'Es el mismo regimen, hay que ver si hay alguna adicional más
            ' For the same regime, non-empty additional keys overwrite the earlier ones.
            If CREOT1 <> "" Then CREOT1F = CREOT1
            If CREOT2 <> "" Then CREOT2F = CREOT2
        Else 'Es otro régimen, ponemos incidencia y borramos CREOT0F, CREOT1F Y CREOT2F
            ' State 3 is never lowered to 2, so 3 outranks a regime conflict.
            If COLEM.COLEM00ESTADOFACTURA <> 3 Then COLEM.COLEM00ESTADOFACTURA = 2
            InfoErrorDet = "ERROR: LA FACTURA TIENE MULTIPLES RÉGIMENES QUE ESTÁN EN CONFLICTO: " & CREOT0F & " Y " & CREOT0 & "." & vbCrLf
            Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
            ' After a conflict, the newest regime replaces the invoice keys, so only the latest
            ' one is reported.
            CREOT0F = CREOT0
            CREOT1F = CREOT1
            CREOT2F = CREOT2
        End If
        'Asignamos el valor a COLEM
        COLEM.COLEM17FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIA = CREOT0F
        COLEM.COLEM18FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIAADICIONAL1 = CREOT1F
        COLEM.COLEM19FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIAADICIONAL2 = CREOT2F

    End Sub
#End Region

#Region "FUNCION PARA ASIGNAR lA CLAVE DE OPERACION EN LA FACTURA EMITIDA (CASO INICIAL)  "
    Public Sub AsignarClaveOperacionIncial(ByVal TRANS As Object, ByVal TRANSDET As Object, ESCLIENTEDECONTADO As Boolean,
                                    ByRef CLAVEOPERACION1 As String, ByRef CLAVEOPERACION2 As String)


        'La clave S2 desaparece con suministros inmediatos, por lo que J pasará a ser siempre considerada una clave trascendente
        'Para clientes de contado se deja J clave general y se pasan todas trascendentes a las correspondientes distintas
        If CLAVEOPERACION1 = "B" And ESCLIENTEDECONTADO = True Then
            CLAVEOPERACION1 = "JB"
        ElseIf CLAVEOPERACION1 = "A" And ESCLIENTEDECONTADO = True Then
            ' A stays A here only so it never reaches the general cash branch, which would turn it
            ' into J.
            CLAVEOPERACION1 = "A"
        ElseIf Left(CLAVEOPERACION1, 1) = "D" And ESCLIENTEDECONTADO = True Then
            CLAVEOPERACION1 = "JR"
        ElseIf Left(CLAVEOPERACION1, 1) = "E" And ESCLIENTEDECONTADO = True Then
            CLAVEOPERACION1 = "JE"
        ElseIf ESCLIENTEDECONTADO = True Then
            ' An X or Y key is moved to the second key, but only when that slot is empty, before
            ' the first key is overwritten with J.
            If CLAVEOPERACION2 = "" And Left(UCase(CLAVEOPERACION1), 1) = "X" Then
                CLAVEOPERACION2 = CLAVEOPERACION1
            ElseIf CLAVEOPERACION2 = "" And Left(UCase(CLAVEOPERACION1), 1) = "Y" Then
                CLAVEOPERACION2 = CLAVEOPERACION1
            End If
            CLAVEOPERACION1 = "J"
        End If

        'Analizamos cliente contado para detectar NI
        If TRANSDET.IVASRTC = "F" Or TRANSDET.IVASRTC = "K" Then
            'Si es indicador ORIGEN como CONTADO y es INICIAL, eventualmente puede haber NI y en ese caso saldrá otra clave, en caso contrario se mantiene
            If Trim(CLAVEOPERACION1 = "J") Then
                CLAVEOPERACION1 = "JR"
            ElseIf TRANSDET.IVASRTC = "F" And CLAVEOPERACION1 = "I" And Left(Trim(TRANSDET.IVACLIENTEPROVEEDOR), 2) <> "43" Then
                CLAVEOPERACION1 = "NI"
            ElseIf TRANSDET.IVASRTC = "K" And CLAVEOPERACION1 = "I" And Left(Trim(TRANSDET.IVACLIENTEPROVEEDOR), 2) <> "43" Then
                CLAVEOPERACION1 = "NI"
            ElseIf InStr(1, CLAVEOPERACION1, "D") = 0 And InStr(1, CLAVEOPERACION1, "KS") = 0 And InStr(1, CLAVEOPERACION1, "S1") = 0 _
            And InStr(1, CLAVEOPERACION1, "S2") = 0 And InStr(1, CLAVEOPERACION1, "S3") = 0 And InStr(1, CLAVEOPERACION1, "S4") = 0 _
            And InStr(1, CLAVEOPERACION1, "S5") = 0 And InStr(1, CLAVEOPERACION2, "D") = 0 And InStr(1, CLAVEOPERACION2, "KS") = 0 _
            And InStr(1, CLAVEOPERACION2, "S1") = 0 And InStr(1, CLAVEOPERACION2, "S2") = 0 And InStr(1, CLAVEOPERACION2, "S3") = 0 _
            And InStr(1, CLAVEOPERACION2, "S4") = 0 And InStr(1, CLAVEOPERACION2, "S5") = 0 Then
                'Si es de contado y no tiene entonces convertimos el break en nula, si es J se queda igual
                If CLAVEOPERACION1 = "R" Then
                    ' This block runs only when neither key contains D, KS or S1 to S5. O keys map
                    ' to their D form.
                    CLAVEOPERACION1 = "DR"
                ElseIf CLAVEOPERACION1 = "OA" Then
                    CLAVEOPERACION1 = "DA"
                ElseIf CLAVEOPERACION1 = "OB" Then
                    CLAVEOPERACION1 = "DB"
                ElseIf CLAVEOPERACION1 = "OI" Then
                    CLAVEOPERACION1 = "DI"
                ElseIf CLAVEOPERACION1 = "OE" Then
                    CLAVEOPERACION1 = "DE"
                ElseIf CLAVEOPERACION2 = "" And CLAVEOPERACION1 <> "D" Then
                    CLAVEOPERACION2 = CLAVEOPERACION1
                    CLAVEOPERACION1 = "D"
                Else
                    CLAVEOPERACION1 = "D"
                End If
            End If
        End If

        'Analizamos caso IVA en caja, caso clave genérica RECC
        If CLAVEOPERACION1 = "I" And InStr(1, CLAVEOPERACION2, "D") = 0 And InStr(1, CLAVEOPERACION2, "S") = 0 Then
            If TRANSDET.IVASRTC = "R" Then 'Es una recti
                ' R is passed for rectifying invoices and C for all others. A False result sets
                ' NI.
                If CompruebaSRTC(TRANSDET.IVACLIENTEPROVEEDOR, TRANS.IMPUESTONIF, TRANSDET.IVAASIENTODOCCONTABLE, "R") = True Then
                    'Es SRTC
                Else 'No es SRTC
                    CLAVEOPERACION1 = "NI"
                End If
            Else
                If CompruebaSRTC(TRANSDET.IVACLIENTEPROVEEDOR, TRANS.IMPUESTONIF, TRANSDET.IVAASIENTODOCCONTABLE, "C") = True Then
                    'No se pone NI porque es compra REC, "No NI
                Else
                    CLAVEOPERACION1 = "NI"
                End If
            End If
        End If

        'Analizamos clave en el sector A3 (PLATA USADA) en emitidas, siempre la clave será NI
        If Trim(CLAVEOPERACION1) = "P" Or Trim(CLAVEOPERACION1) = "PI" Or Trim(CLAVEOPERACION1) = "PS" Then
            ' P, PI and PS become NI unless the account starts with 43.
            If Left(TRANSDET.IVACLIENTEPROVEEDOR, 2) <> "43" Then CLAVEOPERACION1 = "NI"
        End If

    End Sub
#End Region

End Class
