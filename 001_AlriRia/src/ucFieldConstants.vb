Namespace Global.NSFileControl4
    ''' <summary>
    ''' Tags of the status fields of the NSSII table, as CNSII.4 writes them for each reply.
    ''' </summary>
    Public Enum ucFieldConstants As Integer
        Valor = 92
        CodigoPostal = 93
        BaseImponible = 94
        Autorizacion = 95
        Documento = 96
        Codigo = 97
        Periodo = 98
        InternetExplorer = 99
    End Enum
End Namespace
