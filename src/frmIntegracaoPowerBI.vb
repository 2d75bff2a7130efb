Public Class frmIntegracaoPowerBI
    Inherits Form

    Public Sub New(idCliente As Integer, cliente As String)
    End Sub
End Class
