Partial Public Class frmCentralRelatorios
    Inherits Form

    Private ReadOnly dtpInicial As New DateTimePicker()
    Private ReadOnly dtpFinal As New DateTimePicker()
    Private ReadOnly lblImportacoes As New Label()
    Private ReadOnly lblLinhas As New Label()
    Private ReadOnly lblClassificados As New Label()
    Private ReadOnly lblPendentes As New Label()
    Private ReadOnly lblPlano As New Label()
    Private ReadOnly lblDre As New Label()
    Private ReadOnly lblSituacao As New Label()
    Private ReadOnly dgvImportacoes As New DataGridView()
End Class
