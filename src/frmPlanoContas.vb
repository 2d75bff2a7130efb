Public Class frmPlanoContas
    Inherits Form

    Public Property ClienteIdPreSelecionado As Integer
End Class
