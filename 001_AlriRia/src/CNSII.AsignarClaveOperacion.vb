Imports System.Data.SqlClient
Imports System.Math

Imports CNCOMUN
Imports CNINFOEMPRESATableAdapters
Imports CNCOMUNDATOSTableAdapters
Imports CNAUTODETRACTOSTableAdapters
Imports CNCALENDARIOTableAdapters


Imports Infragistics.Excel
Partial Public Class CNSII

  ''' <summary>
  ''' Sets DETEM01FACTURATIPODESGLOSE on COLEMDET from the two keys. COLEMDET is typed Object, so
  ''' the property is looked up at run time, and an object without it fails only when this line
  ''' runs.
  ''' </summary>
  Public Sub AsignarClaveOperacion(COLEMDET As Object, CLAVEOPERACION1 As String, CLAVEOPERACION2 As String)
    ' With no first key, the second key alone decides. When both keys are empty this branch is
    ' skipped, and Case "" below gives 2, the same result this branch would give.
    If CLAVEOPERACION1 = "" And CLAVEOPERACION2 <> "" Then
      Select Case CLAVEOPERACION2
        Case "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 1
        Case "Y", "Y1"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 4
        Case Else
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
      End Select
    Else
      ' Select Case takes the first Case that matches. A first key of Nothing matches "" here, as
      ' it does in the test above.
      Select Case CLAVEOPERACION1
        ' A single space counts as an empty key. For any second key, these first keys give the
        ' same result as the branch above.
        Case "", " ", "0", "A", "B", "C", "ED", "EJ", "ER", "F", "G", "H", "JE", "K", "KS", "L", "LP", "M", "N", "O", "OT", "Q", "R", "RD", "RG", "S", "S1", "S2", "S3", "S4", "S5", "T", "U", "V", "EI"
          If CLAVEOPERACION2 = "Y" Or CLAVEOPERACION2 = "Y1" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 4
          ElseIf CLAVEOPERACION2 = "X0" Or CLAVEOPERACION2 = "X1" Or CLAVEOPERACION2 = "X2" Or CLAVEOPERACION2 = "X4" Or CLAVEOPERACION2 = "X5" Or CLAVEOPERACION2 = "X6" Or CLAVEOPERACION2 = "X7" Or CLAVEOPERACION2 = "X8" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 1
          Else
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
          End If
        Case "D1", "D2", "D3", "D4", "D5", "D"
          If CLAVEOPERACION2 = "Y" Or CLAVEOPERACION2 = "Y1" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 4
          ElseIf CLAVEOPERACION2 = "I" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 3
          ElseIf CLAVEOPERACION2 = "X0" Or CLAVEOPERACION2 = "X1" Or CLAVEOPERACION2 = "X2" Or CLAVEOPERACION2 = "X4" Or CLAVEOPERACION2 = "X5" Or CLAVEOPERACION2 = "X6" Or CLAVEOPERACION2 = "X7" Or CLAVEOPERACION2 = "X8" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 1
          Else
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
          End If
        Case "E"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 9
        Case "I"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 3
        Case "IA"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 7
        Case "IB"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 11
        Case "II"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 7
        Case "IE"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 11
        Case "J"
          ' An empty second key gives 2, which Case Else below would also give. Only in this group
          ' does second key W give 4.
          If CLAVEOPERACION2 = "" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
          Else
            Select Case CLAVEOPERACION2
              Case "D1", "D2", "D3", "D4", "D5", "S1", "S2", "S3", "S4", "S5"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
              Case "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 1
              Case "Y", "Y1", "W"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 4
              Case Else
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
            End Select
          End If

          'X0: Entrega sujeta y no exenta, El destinatário no es un sujeto pasivo o inversión del suj pas –no se emiten facturas-  
          'X1: Entrega sujeta y no exenta, Inversión del suj pas Art 84.I.2ª LIVA -- Factura 
          'X2: Entrega sujeta y no exenta, No generan obligación de expedir factura art 3 RD1619-2012
          '  X4: Entrega sujeta y no exenta, Operaciones descritas en el art 5.1.b) y 5.4 del R.D.1619/2012
          'X5: Entrega sujeta y no exenta, Adquisiciones intracomunitarias de bienes de las Afectadas por el Régimen de OSS no sujetas conforme al artículo 25, apartado 3º de la Ley del IVA.
          'X6: Entrega sujeta y no exenta, Entrega GLP en envases de más de 20 kg y gas natural, art 15.7.LIVA.
          'X7: Entrega sujeta y no exenta, Operaciones de ventas a distancia de conformidad con el art. 14.1.a)
          'X8: Entrega sujeta y no exenta, Oro de inversión del artículo 351 de la Directiva, transpuesto en el art 48.4 de la Lívia
          'Y: Entrega sujeta y no exenta, Facturación de cobros de entrega de bienes por agencias que actúen en nombre y por cuenta ajena de los expedidores o transportistas, cuando estos últimos sean empresarios o profesionales no establecidos en territorio de aplicación del IVA (art 15.6 LIVA). 
          'Y1: Entrega sujeta y no exenta, Operaciones sujetas al Régimen de viajeros mercancía que los viajeros se entreguen a sí mismos en Canarias (Art. 6.1.19º de la LIGIC)

        Case "NI"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 0
        Case "OA", "DA"
          If CLAVEOPERACION2 = "" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 6
          Else
            Select Case CLAVEOPERACION2
              Case "D1", "D2", "D3", "D4", "D5", "S1", "S2", "S3", "S4", "S5"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
              Case "ND", "OT"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 6
              Case "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 5
              Case "Y", "Y1"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 8
              Case Else
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 6
            End Select
          End If
        ' This follows the same pattern as OA/DA, with 10, 9 and 12 in place of 6, 5 and 8.
        Case "OB", "DB"
          If CLAVEOPERACION2 = "" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 10
          Else
            Select Case CLAVEOPERACION2
              Case "D1", "D2", "D3", "D4", "D5", "S1", "S2", "S3", "S4", "S5"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
              Case "ND", "OT"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 10
              Case "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 9
              Case "Y", "Y1"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 12
              Case Else
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 10
            End Select
          End If
        ' This differs from OA/DA only in that D and S second keys give 6 rather than 2.
        Case "OI", "DI"
          If CLAVEOPERACION2 = "" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 6
          Else
            Select Case CLAVEOPERACION2
              Case "D1", "D2", "D3", "D4", "D5", "S1", "S2", "S3", "S4", "S5"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 6
              Case "ND", "OT"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 6
              Case "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 5
              Case "Y", "Y1"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 8
              Case Else
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 6
            End Select
          End If
        ' The results are the same as for OB/DB.
        Case "OE", "DE"
          If CLAVEOPERACION2 = "" Then
            COLEMDET.DETEM01FACTURATIPODESGLOSE = 10
          Else
            Select Case CLAVEOPERACION2
              Case "D1", "D2", "D3", "D4", "D5", "S1", "S2", "S3", "S4", "S5"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 2
              Case "ND", "OT"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 10
              Case "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 9
              Case "Y", "Y1"
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 12
              Case Else
                COLEMDET.DETEM01FACTURATIPODESGLOSE = 10
            End Select
          End If
        Case "P", "PI", "PS" 'ENSANCHE
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 9
        Case "QA" 'ENSANCHE
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 10
        ' When the first key is one of these, the second key is never looked at.
        Case "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 1
        Case "Y", "Y1", "W"
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 4
        ' Any first key not listed above gives 2, whatever the second key is.
        Case Else
          COLEMDET.DETEM01FACTURATIPODESGLOSE = 2 '2
      End Select
    End If
  End Sub

   
 End Class
