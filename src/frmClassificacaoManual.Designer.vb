<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmClassificacaoManual
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Panel1 = New Panel()
        btnCancelar = New Button()
        btnClassificarSelecionados = New Button()
        btnCarregarPendentes = New Button()
        lblResumoManual = New Label()
        Label2 = New Label()
        Label3 = New Label()
        Label1 = New Label()
        cboPlanilha = New ComboBox()
        cboContaPlano = New ComboBox()
        cboCliente = New ComboBox()
        dgvPendentes = New DataGridView()
        Panel1.SuspendLayout()
        CType(dgvPendentes, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(btnCancelar)
        Panel1.Controls.Add(btnClassificarSelecionados)
        Panel1.Controls.Add(btnCarregarPendentes)
        Panel1.Controls.Add(lblResumoManual)
        Panel1.Controls.Add(Label2)
        Panel1.Controls.Add(Label3)
        Panel1.Controls.Add(Label1)
        Panel1.Controls.Add(cboPlanilha)
        Panel1.Controls.Add(cboContaPlano)
        Panel1.Controls.Add(cboCliente)
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(800, 246)
        Panel1.TabIndex = 0
        ' 
        ' btnCancelar
        ' 
        btnCancelar.Location = New Point(540, 134)
        btnCancelar.Name = "btnCancelar"
        btnCancelar.Size = New Size(234, 42)
        btnCancelar.TabIndex = 3
        btnCancelar.Text = "Cancelar"
        btnCancelar.UseVisualStyleBackColor = True
        ' 
        ' btnClassificarSelecionados
        ' 
        btnClassificarSelecionados.Location = New Point(276, 134)
        btnClassificarSelecionados.Name = "btnClassificarSelecionados"
        btnClassificarSelecionados.Size = New Size(234, 42)
        btnClassificarSelecionados.TabIndex = 3
        btnClassificarSelecionados.Text = "Classificar Selecionados"
        btnClassificarSelecionados.UseVisualStyleBackColor = True
        ' 
        ' btnCarregarPendentes
        ' 
        btnCarregarPendentes.Location = New Point(12, 134)
        btnCarregarPendentes.Name = "btnCarregarPendentes"
        btnCarregarPendentes.Size = New Size(234, 42)
        btnCarregarPendentes.TabIndex = 3
        btnCarregarPendentes.Text = "Carregar Pendentes"
        btnCarregarPendentes.UseVisualStyleBackColor = True
        ' 
        ' lblResumoManual
        ' 
        lblResumoManual.BackColor = SystemColors.HotTrack
        lblResumoManual.Dock = DockStyle.Bottom
        lblResumoManual.Font = New Font("Segoe UI", 10.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblResumoManual.ForeColor = Color.White
        lblResumoManual.Location = New Point(0, 189)
        lblResumoManual.Name = "lblResumoManual"
        lblResumoManual.Size = New Size(800, 57)
        lblResumoManual.TabIndex = 2
        lblResumoManual.Text = "Label4"
        lblResumoManual.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(407, 16)
        Label2.Name = "Label2"
        Label2.Size = New Size(61, 20)
        Label2.TabIndex = 1
        Label2.Text = "Planilha"
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(12, 70)
        Label3.Name = "Label3"
        Label3.Size = New Size(150, 20)
        Label3.TabIndex = 1
        Label3.Text = "Conta para classificar"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(12, 16)
        Label1.Name = "Label1"
        Label1.Size = New Size(55, 20)
        Label1.TabIndex = 1
        Label1.Text = "Cliente"
        ' 
        ' cboPlanilha
        ' 
        cboPlanilha.DropDownStyle = ComboBoxStyle.DropDownList
        cboPlanilha.FormattingEnabled = True
        cboPlanilha.Location = New Point(407, 39)
        cboPlanilha.Name = "cboPlanilha"
        cboPlanilha.Size = New Size(367, 28)
        cboPlanilha.TabIndex = 0
        ' 
        ' cboContaPlano
        ' 
        cboContaPlano.DropDownStyle = ComboBoxStyle.DropDownList
        cboContaPlano.FormattingEnabled = True
        cboContaPlano.Location = New Point(12, 93)
        cboContaPlano.Name = "cboContaPlano"
        cboContaPlano.Size = New Size(762, 28)
        cboContaPlano.TabIndex = 0
        ' 
        ' cboCliente
        ' 
        cboCliente.DropDownStyle = ComboBoxStyle.DropDownList
        cboCliente.FormattingEnabled = True
        cboCliente.Location = New Point(12, 39)
        cboCliente.Name = "cboCliente"
        cboCliente.Size = New Size(367, 28)
        cboCliente.TabIndex = 0
        ' 
        ' dgvPendentes
        ' 
        dgvPendentes.AllowUserToAddRows = False
        dgvPendentes.AllowUserToDeleteRows = False
        dgvPendentes.BackgroundColor = Color.White
        dgvPendentes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvPendentes.Dock = DockStyle.Fill
        dgvPendentes.Location = New Point(0, 246)
        dgvPendentes.Name = "dgvPendentes"
        dgvPendentes.ReadOnly = True
        dgvPendentes.RowHeadersWidth = 51
        dgvPendentes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvPendentes.Size = New Size(800, 204)
        dgvPendentes.TabIndex = 1
        ' 
        ' frmClassificacaoManual
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Controls.Add(dgvPendentes)
        Controls.Add(Panel1)
        Name = "frmClassificacaoManual"
        StartPosition = FormStartPosition.CenterScreen
        Text = "frmClassificacaoManual"
        WindowState = FormWindowState.Maximized
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        CType(dgvPendentes, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents cboCliente As ComboBox
    Friend WithEvents dgvPendentes As DataGridView
    Friend WithEvents lblResumoManual As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cboPlanilha As ComboBox
    Friend WithEvents cboContaPlano As ComboBox
    Friend WithEvents btnCancelar As Button
    Friend WithEvents btnClassificarSelecionados As Button
    Friend WithEvents btnCarregarPendentes As Button
End Class
