Public Class frmRegrasClassificacao
    Inherits Form

    Public Property ClienteIdPreSelecionado As Integer
    Public Property PlanilhaIdPreSelecionada As Integer
End Class
