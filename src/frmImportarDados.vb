Public Class frmImportarDados
    Inherits Form

    Public Property ClienteIdPreSelecionado As Integer
End Class
