''' <summary>
''' A plain holder with public fields and no behaviour. Every field is a String, starting as
''' Nothing, except Registro. Values such as Importe are stored as text and are not parsed or
''' checked here.
''' </summary>
Class ApunteClass
  Public Cuenta As String
  Public Descripcion As String
  Public Asto As String
  Public Tipo As String
  Public Importe As String
  Public Diario As String
  Public Punteo As String
  Public Canal As String
  Public Referencia As String
  ''' <summary>
  ''' Registro is the only numeric field in this class, so a new instance has it at 0 rather than
  ''' Nothing.
  ''' </summary>
  Public Registro As Long
  Public Notas As String
  Public Scan As String
  Public Zona As String
  Public Hash As String
  Public Origen As String
End Class
''' <summary>
''' Every field is a String, including FechaFactura, Base, Total and PorcRetencion, so dates,
''' amounts and percentages are kept as unchecked text and all start as Nothing.
''' </summary>
Class IvaClass
  Public CuentaClienteProveedor As String
  Public CuentaIVA As String
  Public Factura As String
  Public FechaFactura As String
  Public TipoIva As String
  Public SRTC As String
  Public Base As String
  Public Total As String
  Public Prorata As String
  Public Titulo As String
  Public NIF As String
  Public NumeroOrden As String
  Public Asto As String
  Public Referencia As String
  Public SerieFacturas As String
  Public CLAVEOPERACION As String
  Public FechaCobro As String
  Public MedioCobro As String
  Public DescripcionMedioCobro As String
  Public PorcRetencion As String
  Public RegimenEspecial As String
  Public Liquido As String
  Public SII_Codigo As String
  Public SII_DescripcionDocumento As String
  Public SII_Id As String
  Public SII_FacturaExtendida As String
  Public SII_FacturaRectificativa_DUA As String
  Public SII_PeriodoPresentacion As String
  Public TipoFactura As String

  Public TipoIng_Gast As String
End Class
Class AnaliticaClass
  Public GRD As String
  Public CuentaContable As String
  Public CuentaAnalitica As String
  Public Ceco As String
  Public Coco As String
  Public Cini As String
  ''' <summary>
  ''' The identifier contains the accented letter ó, which VB accepts, so any code that reads this
  ''' field must use that exact spelling.
  ''' </summary>
  Public Descripción As String
  Public Importe As String
End Class
Class CarteraClass
  Public FechaVencimiento As String
  Public Cuenta As String
  Public Cartera As String
  Public Notas As String
  Public Importe As String
  Public Marca As String
  Public Titulo As String
End Class
Class AnaliControl
  Public GRD As String
  Public Cuenta As String
  Public Control As String
  ''' <summary>
  ''' BookMark is the only non-String field of AnaliControl and starts at 0 on a new instance.
  ''' </summary>
  Public BookMark As Integer
End Class
Class RetencionesClass
  Public CLIENTE_PROVEEDOR As String
  Public NOMBRE As String
  Public NIF As String
  Public FACTURA_N As String
  Public BASE As String
  Public CLAVE As String
  Public ASIENTO_CONTABLE As String
  Public CUENTA_RETENCION As String
  Public CTA_RET_ESPECIE As String
  Public FECHA_FACTURA As String
  Public NUMERO_ORDEN As String
  Public Porc_RETENCION As String
  Public PORC_RET_ESPECIE As String
  Public PROVINCIA As String
  Public EJERCICIO_DEVENGO As String
  Public CTA_BASE_ESPECIE As String
  Public PUNTEO As String
  Public FECHA_CONTABLE As String
  Public SERIE_FACTURAS As String
  Public SUBCLAVE As String
  Public FECHA_COBRO_PAGO As String
  Public BASE_ESPECIE As String
  Public RETENCION As String
  Public RET_ESPECIE As String
  Public LIQUIDO As String
  Public CTA_GASTOS As String
  Public GASTOS As String
  Public CTA_INGRESOS_A_CUENTA As String
  Public INGRESO_CTA_EFECTUADO As String
  Public INGRESO_CTA_REPERCUTIDO As String
  Public MODELO As String
  Public PRESENTACION As String
  Public ID As String
  Public REFERENCIA_CATASTRAL As String
  Public ANULADO As String
  Public SITUACION As String

  ''' <summary>
  ''' Campos is created along with each instance, so it starts as an empty list, while the String
  ''' fields above start as Nothing.
  ''' </summary>
  Public Campos As New List(Of String)
End Class
''' <summary>
''' The Serializable attribute lets serializers that honour it persist instances. Unlike the classes
''' above, this one uses auto-implemented properties, with NUMERO starting at 0 and the String
''' properties at Nothing.
''' </summary>
<Serializable> Public Class Favorito
  Public Property NUMERO As Integer
  Public Property COMANDO As String
  Public Property ARCHIVO As String
  Public Property VARIOS As String
  Public Property IP As String
  Public Property IMAGE As String
  Public Property TOOLTIP As String
End Class
