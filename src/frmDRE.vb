Public Class frmDRE
    Inherits Form

    Public Property ClienteIdPreSelecionado As Integer
    Public Property DataInicialPreSelecionada As Date?
    Public Property DataFinalPreSelecionada As Date?
End Class
