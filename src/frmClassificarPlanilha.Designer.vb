<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClassificarPlanilha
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
        Me.Panel1 = New Panel()
        Me.lblResumo = New Label()
        Me.btnCancelar = New Button()
        Me.btnVerPendentes = New Button()
        Me.btnCarregarResumo = New Button()
        Me.btnExecutarClassificacao = New Button()
        Me.Label2 = New Label()
        Me.Label1 = New Label()
        Me.cboPlanilha = New ComboBox()
        Me.cboCliente = New ComboBox()
        Me.dgvResultado = New DataGridView()
        Me.btnAbrirRegras = New Button()
        Me.Panel1.SuspendLayout()
        CType(Me.dgvResultado, ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        ' 
        ' Panel1
        ' 
        Me.Panel1.Controls.Add(Me.lblResumo)
        Me.Panel1.Controls.Add(Me.btnAbrirRegras)
        Me.Panel1.Controls.Add(Me.btnCancelar)
        Me.Panel1.Controls.Add(Me.btnVerPendentes)
        Me.Panel1.Controls.Add(Me.btnCarregarResumo)
        Me.Panel1.Controls.Add(Me.btnExecutarClassificacao)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cboPlanilha)
        Me.Panel1.Controls.Add(Me.cboCliente)
        Me.Panel1.Dock = DockStyle.Top
        Me.Panel1.Location = New Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New Size(1209, 228)
        Me.Panel1.TabIndex = 0
        ' 
        ' lblResumo
        ' 
        Me.lblResumo.BackColor = SystemColors.HotTrack
        Me.lblResumo.Dock = DockStyle.Bottom
        Me.lblResumo.Font = New Font("Segoe UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        Me.lblResumo.ForeColor = Color.White
        Me.lblResumo.Location = New Point(0, 149)
        Me.lblResumo.Name = "lblResumo"
        Me.lblResumo.Size = New Size(1209, 79)
        Me.lblResumo.TabIndex = 3
        Me.lblResumo.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' btnCancelar
        ' 
        Me.btnCancelar.Font = New Font("Segoe UI", 10.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        Me.btnCancelar.Location = New Point(976, 87)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New Size(218, 59)
        Me.btnCancelar.TabIndex = 2
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = True
        ' 
        ' btnVerPendentes
        ' 
        Me.btnVerPendentes.Font = New Font("Segoe UI", 10.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        Me.btnVerPendentes.Location = New Point(494, 87)
        Me.btnVerPendentes.Name = "btnVerPendentes"
        Me.btnVerPendentes.Size = New Size(218, 59)
        Me.btnVerPendentes.TabIndex = 2
        Me.btnVerPendentes.Text = "Ver Pendentes"
        Me.btnVerPendentes.UseVisualStyleBackColor = True
        ' 
        ' btnCarregarResumo
        ' 
        Me.btnCarregarResumo.Font = New Font("Segoe UI", 10.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        Me.btnCarregarResumo.Location = New Point(253, 87)
        Me.btnCarregarResumo.Name = "btnCarregarResumo"
        Me.btnCarregarResumo.Size = New Size(218, 59)
        Me.btnCarregarResumo.TabIndex = 2
        Me.btnCarregarResumo.Text = "Carregar Resumo"
        Me.btnCarregarResumo.UseVisualStyleBackColor = True
        ' 
        ' btnExecutarClassificacao
        ' 
        Me.btnExecutarClassificacao.Font = New Font("Segoe UI", 10.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        Me.btnExecutarClassificacao.Location = New Point(12, 87)
        Me.btnExecutarClassificacao.Name = "btnExecutarClassificacao"
        Me.btnExecutarClassificacao.Size = New Size(218, 59)
        Me.btnExecutarClassificacao.TabIndex = 2
        Me.btnExecutarClassificacao.Text = "Executar Classificacao"
        Me.btnExecutarClassificacao.UseVisualStyleBackColor = True
        ' 
        ' Label2
        ' 
        Me.Label2.AutoSize = True
        Me.Label2.Location = New Point(529, 18)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New Size(61, 20)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Planilha"
        ' 
        ' Label1
        ' 
        Me.Label1.AutoSize = True
        Me.Label1.Location = New Point(12, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New Size(55, 20)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Cliente"
        ' 
        ' cboPlanilha
        ' 
        Me.cboPlanilha.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboPlanilha.FormattingEnabled = True
        Me.cboPlanilha.Location = New Point(529, 41)
        Me.cboPlanilha.Name = "cboPlanilha"
        Me.cboPlanilha.Size = New Size(462, 28)
        Me.cboPlanilha.TabIndex = 0
        ' 
        ' cboCliente
        ' 
        Me.cboCliente.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboCliente.FormattingEnabled = True
        Me.cboCliente.Location = New Point(12, 41)
        Me.cboCliente.Name = "cboCliente"
        Me.cboCliente.Size = New Size(462, 28)
        Me.cboCliente.TabIndex = 0
        ' 
        ' dgvResultado
        ' 
        Me.dgvResultado.AllowUserToAddRows = False
        Me.dgvResultado.AllowUserToDeleteRows = False
        Me.dgvResultado.BackgroundColor = Color.White
        Me.dgvResultado.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvResultado.Dock = DockStyle.Fill
        Me.dgvResultado.Location = New Point(0, 228)
        Me.dgvResultado.Name = "dgvResultado"
        Me.dgvResultado.ReadOnly = True
        Me.dgvResultado.RowHeadersWidth = 51
        Me.dgvResultado.Size = New Size(1209, 222)
        Me.dgvResultado.TabIndex = 1
        ' 
        ' btnAbrirRegras
        ' 
        Me.btnAbrirRegras.Font = New Font("Segoe UI", 10.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        Me.btnAbrirRegras.Location = New Point(735, 87)
        Me.btnAbrirRegras.Name = "btnAbrirRegras"
        Me.btnAbrirRegras.Size = New Size(218, 59)
        Me.btnAbrirRegras.TabIndex = 2
        Me.btnAbrirRegras.Text = "Abrir Regras de Classificação"
        Me.btnAbrirRegras.UseVisualStyleBackColor = True
        ' 
        ' frmClassificarPlanilha
        ' 
        Me.AutoScaleDimensions = New SizeF(8F, 20F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(1209, 450)
        Me.Controls.Add(Me.dgvResultado)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "frmClassificarPlanilha"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "frmClassificarPlanilha"
        Me.WindowState = FormWindowState.Maximized
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.dgvResultado, ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cboPlanilha As ComboBox
    Friend WithEvents cboCliente As ComboBox
    Friend WithEvents lblResumo As Label
    Friend WithEvents btnCancelar As Button
    Friend WithEvents btnVerPendentes As Button
    Friend WithEvents btnCarregarResumo As Button
    Friend WithEvents btnExecutarClassificacao As Button
    Friend WithEvents dgvResultado As DataGridView
    Friend WithEvents btnAbrirRegras As Button
End Class
