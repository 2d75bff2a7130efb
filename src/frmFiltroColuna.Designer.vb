Partial Class frmFiltroColuna
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtLocalizar As New TextBox()
    Private ReadOnly lista As New CheckedListBox()
    Private ReadOnly chkAvancado As New CheckBox()
    Private ReadOnly cboOperador As New ComboBox()
    Private ReadOnly txtValor1 As New TextBox()
    Private ReadOnly txtValor2 As New TextBox()
    Private ReadOnly dtpValor1 As New DateTimePicker()
    Private ReadOnly dtpValor2 As New DateTimePicker()

End Class
