<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigurarDRE
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Panel1 = New Panel()
        btnClassificarAutomaticamente = New Button()
        btnFechar = New Button()
        btnSalvar = New Button()
        lblCliente = New Label()
        dgvContasDRE = New DataGridView()
        Panel1.SuspendLayout()
        CType(dgvContasDRE, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(btnClassificarAutomaticamente)
        Panel1.Controls.Add(btnFechar)
        Panel1.Controls.Add(btnSalvar)
        Panel1.Controls.Add(lblCliente)
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(800, 125)
        Panel1.TabIndex = 0
        ' 
        ' btnClassificarAutomaticamente
        ' 
        btnClassificarAutomaticamente.Font = New Font("Segoe UI", 13.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        btnClassificarAutomaticamente.Location = New Point(250, 40)
        btnClassificarAutomaticamente.Name = "btnClassificarAutomaticamente"
        btnClassificarAutomaticamente.Size = New Size(290, 79)
        btnClassificarAutomaticamente.TabIndex = 1
        btnClassificarAutomaticamente.Text = "Classificar Automaticamente"
        btnClassificarAutomaticamente.UseVisualStyleBackColor = True
        ' 
        ' btnFechar
        ' 
        btnFechar.Font = New Font("Segoe UI", 13.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        btnFechar.Location = New Point(546, 40)
        btnFechar.Name = "btnFechar"
        btnFechar.Size = New Size(242, 79)
        btnFechar.TabIndex = 2
        btnFechar.Text = "Cancelar"
        btnFechar.UseVisualStyleBackColor = True
        ' 
        ' btnSalvar
        ' 
        btnSalvar.Font = New Font("Segoe UI", 13.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        btnSalvar.Location = New Point(12, 40)
        btnSalvar.Name = "btnSalvar"
        btnSalvar.Size = New Size(232, 79)
        btnSalvar.TabIndex = 0
        btnSalvar.Text = "Salvar"
        btnSalvar.UseVisualStyleBackColor = True
        ' 
        ' lblCliente
        ' 
        lblCliente.BackColor = Color.Black
        lblCliente.Dock = DockStyle.Top
        lblCliente.FlatStyle = FlatStyle.Popup
        lblCliente.Font = New Font("Segoe UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblCliente.ForeColor = SystemColors.MenuHighlight
        lblCliente.Location = New Point(0, 0)
        lblCliente.Name = "lblCliente"
        lblCliente.Size = New Size(800, 37)
        lblCliente.TabIndex = 0
        lblCliente.Text = "Empresa"
        lblCliente.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' dgvContasDRE
        ' 
        dgvContasDRE.AllowUserToAddRows = False
        dgvContasDRE.AllowUserToDeleteRows = False
        dgvContasDRE.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        dgvContasDRE.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        dgvContasDRE.BackgroundColor = Color.White
        dgvContasDRE.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvContasDRE.Dock = DockStyle.Fill
        dgvContasDRE.Location = New Point(0, 125)
        dgvContasDRE.Name = "dgvContasDRE"
        dgvContasDRE.ReadOnly = True
        dgvContasDRE.RowHeadersWidth = 51
        dgvContasDRE.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvContasDRE.Size = New Size(800, 325)
        dgvContasDRE.TabIndex = 0
        ' 
        ' frmConfigurarDRE
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Controls.Add(dgvContasDRE)
        Controls.Add(Panel1)
        Name = "frmConfigurarDRE"
        StartPosition = FormStartPosition.CenterScreen
        Text = "frmConfigurarDRE"
        WindowState = FormWindowState.Maximized
        Panel1.ResumeLayout(False)
        CType(dgvContasDRE, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblCliente As Label
    Friend WithEvents dgvContasDRE As DataGridView
    Friend WithEvents btnFechar As Button
    Friend WithEvents btnSalvar As Button
    Friend WithEvents btnClassificarAutomaticamente As Button
End Class
