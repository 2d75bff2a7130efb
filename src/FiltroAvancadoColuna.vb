''' <summary>
''' Holds one advanced column condition: detected type, operator text and up to two values.
''' </summary>
Public Class FiltroAvancadoColuna
    Public Property Tipo As String
    Public Property Operador As String
    Public Property Valor1 As Object
    Public Property Valor2 As Object
End Class
