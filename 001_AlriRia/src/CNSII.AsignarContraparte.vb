' Works out the counterparty of an issued invoice and writes its name, NIF or foreign ID, country
' code and ID type into the COLEM record. The NIF in TRANS is either resolved through
' DatosGlobalesContraparte or, when it is empty and PonerIdExportaciones is on, replaced by an ID
' built from the client name, the client account or the current time, picked by
' OPCIONIDEXPORTACION and the country in TRANSDET.IVAPAIS. A second pass branches on
' PAISCONTRAPARTE: foreign or unknown countries fill the other-ID fields, Spanish ones the NIF
' field. Each message is appended both to COLEM50INCIDENCIASFRA and to one Sberrores buffer (0
' notices of built IDs, 1 warnings, 2 errors). COLEM00ESTADOFACTURA is set to 3 on errors and to 1
' on warnings only while it is below 2.
Partial Public Class CNSII

    ''' <summary>
    ''' The ByRef name, country, ID type, cash-criterion flag and SeLeAsignaID carry results out,
    ''' and the later branches also read them. Sberrores must hold at least three builders, since
    ''' indexes 0 to 2 are appended to.
    ''' </summary>
    Public Sub AsignarContraparte(ByVal COLEM As Object, ByVal TRANS As Object, ByVal TRANSDET As Object, ByRef NOMBRECONTRAPARTE As String, ByRef PAISCONTRAPARTE As String, ByRef TIPOIDCONTRAPARTE As String, ByRef CONTRAPARTECRITERIOCAJA As Boolean, ByRef Sberrores() As System.Text.StringBuilder, ByRef InfoErrorBase As String, ByRef InfoErrorDet As String, ByRef EstadoFra As Long, ByRef SeLeAsignaID As Boolean)
        ' With the option off, an empty NIF is always a serious error and no substitute ID is
        ' built.
        If PonerIdExportaciones = False Then
            If TRANS.IMPUESTONIF = "" Then
                COLEM.COLEM00ESTADOFACTURA = 3
                InfoErrorDet = "ERROR GRAVE: NIF/ID VACÍA SIN SER CUENTA DE CLIENTE SIN IDENTIFICAR, SIN ASIGNAR EN CONFIGURACIÓN COMO IDENTIFICAR, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
            Else
                ' Hands the NIF and the output arguments to DatosGlobalesContraparte; whatever
                ' those arguments hold afterwards drives the country and ID-type handling further
                ' down.
                DatosGlobalesContraparte(TRANS.IMPUESTONIF, NOMBRECONTRAPARTE, PAISCONTRAPARTE, TIPOIDCONTRAPARTE, CONTRAPARTECRITERIOCAJA, SeLeAsignaID)
            End If
        Else
            ' Here the NIF is trimmed first, so a NIF of only spaces counts as empty and may be
            ' replaced by a built ID.
            If Trim(TRANS.IMPUESTONIF) = "" Then
                ' -1 means no substitute ID is configured, so an empty NIF stays a serious error.
                If OPCIONIDEXPORTACION = -1 Then
                    COLEM.COLEM00ESTADOFACTURA = 3
                    InfoErrorDet = "ERROR GRAVE: NIF/ID VACÍA SIN SER CUENTA DE CLIENTE SIN IDENTIFICAR, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                    ' The message goes into the error buffer, matching the state 3 just set.
                    Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
                ElseIf Left(TRANSDET.IVAPAIS, 2) = "ES" Then
                    COLEM.COLEM00ESTADOFACTURA = 3
                    InfoErrorDet = "ERROR GRAVE: NIF/ID VACÍA SIN SER CUENTA DE CLIENTE SIN IDENTIFICAR, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                    Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
                Else
                    ' When the book country is also empty nothing is logged here; the outcome is
                    ' left to the country checks after this block.
                    If Left(TRANSDET.IVAPAIS, 2) <> "" Then
                        If OPCIONIDEXPORTACION = 0 Then 'NOMBRE CLIENTE
                            If Trim(TRANS.IMPUESTONOMBRE) = "" Then
                                COLEM.COLEM00ESTADOFACTURA = 3
                                InfoErrorDet = "ERROR GRAVE: NIF/ID VACÍA, SIN NOMBRE DE CLIENTE EN REGISTRO IVA/IGIC CON OPCIÓN SELECCIONADA DE USAR NOMBRE CLIENTE COMO ID, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                                Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
                            Else
                                ' The name without spaces becomes the NIF itself, e.g. " ACME
                                ' Trading Ltd " gives "ACMETradingLtd", and the trimmed name is
                                ' kept as the counterparty name.
                                TRANS.IMPUESTONIF = Replace(Trim(TRANS.IMPUESTONOMBRE), " ", "")
                                NOMBRECONTRAPARTE = Trim(TRANS.IMPUESTONOMBRE)
                                PAISCONTRAPARTE = Left(TRANSDET.IVAPAIS, 2)
                                ' Built IDs always use type "06" with the book country, so the
                                ' foreign branch below handles them.
                                TIPOIDCONTRAPARTE = "06"
                                InfoErrorDet = "AVISO: REGISTRO DE IVA/IGIC SIN NIF/ID ASIGNADA, SE HA ASIGNADO SEGÚN CONFIGURACIÓN COMO ID EL NOMBRE SIN ESPACIOS BAJO RESPONSABILIDAD DEL PRESENTANTE" & vbNewLine
                                Sberrores(0).Append(InfoErrorBase & InfoErrorDet)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
                                ' A notice never lowers the state: a record already at 2 or 3
                                ' keeps it, and only 0 becomes 1.
                                If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                            End If
                        ElseIf OPCIONIDEXPORTACION = 1 Then 'CUENTA CLIENTE
                            If Trim(TRANSDET.IVACLIENTEPROVEEDOR) = "" Then
                                COLEM.COLEM00ESTADOFACTURA = 3
                                InfoErrorDet = "ERROR GRAVE: NIF/ID VACÍA, SIN CUENTA DE CLIENTE EN REGISTRO IVA/IGIC CON OPCIÓN SELECCIONADA DE USAR CUENTA CLIENTE COMO ID, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                                Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
                            Else
                                ' The client account from the detail record, with spaces removed,
                                ' stands in as the NIF.
                                TRANS.IMPUESTONIF = Replace(Trim(TRANSDET.IVACLIENTEPROVEEDOR), " ", "")
                                NOMBRECONTRAPARTE = Trim(TRANS.IMPUESTONOMBRE)
                                PAISCONTRAPARTE = Left(TRANSDET.IVAPAIS, 2)
                                TIPOIDCONTRAPARTE = "06"
                                InfoErrorDet = "AVISO: REGISTRO DE IVA/IGIC SIN NIF/ID ASIGNADA, SE HA ASIGNADO SEGÚN CONFIGURACIÓN COMO ID LA CUENTA CONTABLE SIN ESPACIOS BAJO RESPONSABILIDAD DEL PRESENTANTE" & vbNewLine
                                Sberrores(0).Append(InfoErrorBase & InfoErrorDet)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
                                If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                            End If
                        ElseIf OPCIONIDEXPORTACION = 2 Then 'FECHAHORA
                            ' Date.Now is turned into text using the current culture and stripped
                            ' of "/", ":" and spaces, so a form like "dd/MM/yyyy HH:mm:ss"
                            ' collapses to 14 digits; two records handled within the same second
                            ' get the same ID.
                            TRANS.IMPUESTONIF = Replace(Replace(Replace(Date.Now, "/", ""), ":", ""), " ", "")
                            NOMBRECONTRAPARTE = Trim(TRANS.IMPUESTONOMBRE)
                            PAISCONTRAPARTE = Left(TRANSDET.IVAPAIS, 2)
                            TIPOIDCONTRAPARTE = "06"
                            InfoErrorDet = "AVISO: REGISTRO DE IVA/IGIC SIN NIF/ID ASIGNADA, SE HA ASIGNADO SEGÚN CONFIGURACIÓN COMO ID UN CÓDIGO ALEATORIO CON FECHA Y HORA BAJO RESPONSABILIDAD DEL PRESENTANTE" & vbNewLine
                            Sberrores(0).Append(InfoErrorBase & InfoErrorDet)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet         'Incidencias
                            If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                        Else
                            ' Any other OPCIONIDEXPORTACION value is treated like having no
                            ' substitute configured.
                            COLEM.COLEM00ESTADOFACTURA = 3
                            InfoErrorDet = "ERROR GRAVE: NIF/ID VACÍA SIN SER CUENTA DE CLIENTE SIN IDENTIFICAR, SIN ASIGNAR EN CONFIGURACIÓN COMO IDENTIFICAR, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                            Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
                        End If
                    End If
                End If
            ElseIf TRANS.IMPUESTONIF = "" Then
                COLEM.COLEM00ESTADOFACTURA = 3
                InfoErrorDet = "ERROR GRAVE: NIF/ID VACÍA SIN SER CUENTA DE CLIENTE SIN IDENTIFICAR, SIN ASIGNAR EN CONFIGURACIÓN COMO IDENTIFICAR, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet
            Else
                DatosGlobalesContraparte(TRANS.IMPUESTONIF, NOMBRECONTRAPARTE, PAISCONTRAPARTE, TIPOIDCONTRAPARTE, CONTRAPARTECRITERIOCAJA, SeLeAsignaID)
            End If
        End If
        ' A name already filled by the lookup wins; otherwise the trimmed name from the tax record
        ' is used.
        If NOMBRECONTRAPARTE = "" Then
            NOMBRECONTRAPARTE = Trim(TRANS.IMPUESTONOMBRE)
        End If
        COLEM.COLEM40FACTURAEXPEDIDACONTRAPARTENOMBRERAZON = NOMBRECONTRAPARTE

        ' An empty country also enters this branch, so the foreign-ID field is filled first and
        ' cleared again if the record turns out to be Spanish.
        If PAISCONTRAPARTE <> "ES" Then
            COLEM.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID = TRANS.IMPUESTONIF
            If PAISCONTRAPARTE = "" Then
                ' With no country from the lookup, a book country starting with "ES" (any case)
                ' marks the record Spanish: type "02", NIF field set, foreign fields cleared.
                If UCase(Left(TRANSDET.IVAPAIS, 2)) = "ES" Then
                    PAISCONTRAPARTE = "ES"
                    TIPOIDCONTRAPARTE = "02"
                    COLEM.COLEM42FACTURAEXPEDIDACONTRAPARTENIF = TRANS.IMPUESTONIF
                    COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = ""
                    COLEM.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE = ""
                    COLEM.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID = ""
                    ' m_ComprobarNif decides between a warning (the NIF is accepted as Spanish)
                    ' and a serious error.
                    If m_ComprobarNif(Trim(TRANS.IMPUESTONIF)) Then
                        If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                        InfoErrorDet = "AVISO: NO SE HA ENCONTRADO EL NIF EN LOS DATOS DE LA EMPRESA, SE DA POR BUENO COMO ESPAÑOL USANDO LOS DATOS DEL LIBRO DE IVA/IGIC Y EL CLIENTE SE RESPONSABILIZA DE PRESENTARLO ASI ANTE HACIENDA" & vbNewLine
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet         'Incidencias

                    Else
                        COLEM.COLEM00ESTADOFACTURA = 3
                        InfoErrorDet = "ERROR GRAVE: NIF ESPAÑOL INCORRECTO, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                        Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet         'Incidencias
                    End If
                    ' Clearing SeLeAsignaID tells the caller this counterparty was not resolved by
                    ' the lookup.
                    SeLeAsignaID = False
                Else
                    ' A non-empty book country is taken as the foreign country with ID type "06".
                    If Left(TRANSDET.IVAPAIS, 2) <> "" Then
                        COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = Left(TRANSDET.IVAPAIS, 2)
                        COLEM.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE = "06"
                    ElseIf m_ComprobarNif(Trim(TRANS.IMPUESTONIF)) And Len(TRANS.IMPUESTONIF) = 9 Then
                        If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                        COLEM.COLEM42FACTURAEXPEDIDACONTRAPARTENIF = TRANS.IMPUESTONIF
                        COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = ""
                        COLEM.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE = ""
                        COLEM.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID = ""
                        PAISCONTRAPARTE = "ES"
                        TIPOIDCONTRAPARTE = "02"
                        InfoErrorDet = "AVISO: NO SE HA ENCONTRADO EL NIF EN LOS DATOS DE LA EMPRESA, SE DA POR BUENO COMO ESPAÑOL USANDO LOS DATOS DEL LIBRO DE IVA/IGIC Y EL CLIENTE SE RESPONSABILIZA DE PRESENTARLO ASI ANTE HACIENDA" & vbNewLine
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet         'Incidencias

                    Else
                        ' Neither a country nor a valid Spanish NIF is available, so the country
                        ' code stays empty and the record is marked as an error.
                        COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = ""
                        COLEM.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE = "06"
                        COLEM.COLEM00ESTADOFACTURA = 3
                        InfoErrorDet = "ERROR: NO SE HA PODIDO ASIGNAR EL PAIS EXTRANJERO SEGÚN EL LIBRO IMPUESTOS, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                        Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet         'Incidencias
                    End If
                End If
            Else
                ' When SeLeAsignaID is set, a non-blank book country overrides the looked-up
                ' country; e.g. lookup "FR" with book "DE" gives "DE", and a blank book keeps
                ' "FR".
                If SeLeAsignaID Then
                    If Trim(Left(TRANSDET.IVAPAIS, 2)) = "" Then
                        COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = PAISCONTRAPARTE
                    Else
                        If Left(TRANSDET.IVAPAIS, 2) <> PAISCONTRAPARTE Then
                            COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = Left(TRANSDET.IVAPAIS, 2)
                        Else
                            COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = PAISCONTRAPARTE
                        End If
                    End If
                    COLEM.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE = TIPOIDCONTRAPARTE
                Else
                    ' Otherwise the looked-up country and type are used as they are.
                    COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = PAISCONTRAPARTE
                    COLEM.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE = TIPOIDCONTRAPARTE
                End If
            End If
        ElseIf Val(TIPOIDCONTRAPARTE) = 3 Or Val(TIPOIDCONTRAPARTE) = 7 Then
            COLEM.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID = TRANS.IMPUESTONIF
            COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS = PAISCONTRAPARTE
            COLEM.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE = TIPOIDCONTRAPARTE
        Else
            ' Every other Spanish case puts the NIF in the NIF field; an empty NIF is stored
            ' without the character check.
            COLEM.COLEM42FACTURAEXPEDIDACONTRAPARTENIF = TRANS.IMPUESTONIF
            If TRANS.IMPUESTONIF <> "" Then
                ' CompruebaIlegalesNIFEmitida returns True when the NIF has characters that are
                ' not accepted and sets EstadoFra, which becomes the record state as given.
                ' InfoErrorDet is overwritten just after, so this fixed text is what gets logged.
                If CompruebaIlegalesNIFEmitida(TRANS.IMPUESTONIF, EstadoFra, InfoErrorDet) Then
                    COLEM.COLEM00ESTADOFACTURA = EstadoFra
                    InfoErrorDet = "ERROR GRAVE: NIF CON CARACTERES NO ACEPTADOS, HACIENDA DENEGARÁ LA FACTURA" & vbNewLine
                    ' The buffer index is the state minus one, so EstadoFra 3 goes to the error
                    ' buffer 2 and EstadoFra 1 to buffer 0; a state of 0 or above 3 would fall
                    ' outside the array.
                    Sberrores(EstadoFra - 1).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & InfoErrorBase & InfoErrorDet         'Incidencias
                End If
            End If
        End If
    End Sub

End Class
