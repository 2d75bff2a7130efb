<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfigurarColunas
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.sugerirConfig = New System.Windows.Forms.Button()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.btnSalvarConfiguracao = New System.Windows.Forms.Button()
        Me.btnCarregarColunas = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboPlanilha = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboCliente = New System.Windows.Forms.ComboBox()
        Me.dgvColunas = New System.Windows.Forms.DataGridView()
        Me.Panel1.SuspendLayout()
        CType(Me.dgvColunas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.sugerirConfig)
        Me.Panel1.Controls.Add(Me.btnCancelar)
        Me.Panel1.Controls.Add(Me.btnSalvarConfiguracao)
        Me.Panel1.Controls.Add(Me.btnCarregarColunas)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.cboPlanilha)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cboCliente)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1203, 163)
        Me.Panel1.TabIndex = 0
        '
        'sugerirConfig
        '
        Me.sugerirConfig.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold)
        Me.sugerirConfig.Location = New System.Drawing.Point(919, 85)
        Me.sugerirConfig.Name = "sugerirConfig"
        Me.sugerirConfig.Size = New System.Drawing.Size(269, 72)
        Me.sugerirConfig.TabIndex = 7
        Me.sugerirConfig.Text = "Sugerir Configuração"
        Me.sugerirConfig.UseVisualStyleBackColor = True
        '
        'btnCancelar
        '
        Me.btnCancelar.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold)
        Me.btnCancelar.Location = New System.Drawing.Point(618, 85)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(269, 72)
        Me.btnCancelar.TabIndex = 7
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = True
        '
        'btnSalvarConfiguracao
        '
        Me.btnSalvarConfiguracao.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold)
        Me.btnSalvarConfiguracao.Location = New System.Drawing.Point(317, 85)
        Me.btnSalvarConfiguracao.Name = "btnSalvarConfiguracao"
        Me.btnSalvarConfiguracao.Size = New System.Drawing.Size(269, 72)
        Me.btnSalvarConfiguracao.TabIndex = 8
        Me.btnSalvarConfiguracao.Text = "Salvar Configuracão"
        Me.btnSalvarConfiguracao.UseVisualStyleBackColor = True
        '
        'btnCarregarColunas
        '
        Me.btnCarregarColunas.Font = New System.Drawing.Font("Segoe UI", 13.0!, System.Drawing.FontStyle.Bold)
        Me.btnCarregarColunas.Location = New System.Drawing.Point(16, 85)
        Me.btnCarregarColunas.Name = "btnCarregarColunas"
        Me.btnCarregarColunas.Size = New System.Drawing.Size(269, 72)
        Me.btnCarregarColunas.TabIndex = 9
        Me.btnCarregarColunas.Text = "Carregar Colunas"
        Me.btnCarregarColunas.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(608, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 20)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Planilha"
        '
        'cboPlanilha
        '
        Me.cboPlanilha.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboPlanilha.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPlanilha.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboPlanilha.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPlanilha.FormattingEnabled = True
        Me.cboPlanilha.Location = New System.Drawing.Point(608, 32)
        Me.cboPlanilha.Name = "cboPlanilha"
        Me.cboPlanilha.Size = New System.Drawing.Size(580, 36)
        Me.cboPlanilha.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 20)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Cliente"
        '
        'cboCliente
        '
        Me.cboCliente.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCliente.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboCliente.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboCliente.FormattingEnabled = True
        Me.cboCliente.Location = New System.Drawing.Point(12, 32)
        Me.cboCliente.Name = "cboCliente"
        Me.cboCliente.Size = New System.Drawing.Size(590, 36)
        Me.cboCliente.TabIndex = 0
        '
        'dgvColunas
        '
        Me.dgvColunas.AllowUserToAddRows = False
        Me.dgvColunas.AllowUserToDeleteRows = False
        Me.dgvColunas.BackgroundColor = System.Drawing.Color.White
        Me.dgvColunas.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvColunas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvColunas.Location = New System.Drawing.Point(0, 163)
        Me.dgvColunas.MultiSelect = False
        Me.dgvColunas.Name = "dgvColunas"
        Me.dgvColunas.RowHeadersWidth = 51
        Me.dgvColunas.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvColunas.Size = New System.Drawing.Size(1203, 287)
        Me.dgvColunas.TabIndex = 1
        '
        'frmConfigurarColunas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1203, 450)
        Me.Controls.Add(Me.dgvColunas)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "frmConfigurarColunas"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configurar Colunas"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.dgvColunas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label2 As Label
    Friend WithEvents cboPlanilha As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cboCliente As ComboBox
    Friend WithEvents btnCancelar As Button
    Friend WithEvents btnSalvarConfiguracao As Button
    Friend WithEvents btnCarregarColunas As Button
    Friend WithEvents dgvColunas As DataGridView
    Friend WithEvents sugerirConfig As Button
End Class
