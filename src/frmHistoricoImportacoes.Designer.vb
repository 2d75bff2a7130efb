Partial Public Class frmHistoricoImportacoes
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblResumo As New Label()
End Class
