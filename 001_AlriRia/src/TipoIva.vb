''' <summary>
''' Plain record of six public string fields with no behaviour.
''' </summary>
Public Class TipoIva
    Public Tipo As String
    Public Descripcion As String
    Public Iva As String
    Public Recargo As String
    Public ClaveOp As String
    Public ClaveOp2 As String
End Class
