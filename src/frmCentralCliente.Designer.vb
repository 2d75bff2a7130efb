Partial Class frmCentralCliente
    Inherits System.Windows.Forms.Form

    Private ReadOnly pnlConteudo As New FlowLayoutPanel()
    Private ReadOnly lblSecao As New Label()
    Private ReadOnly lblDescricao As New Label()

End Class
