<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCliente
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
        chkAtivo = New CheckBox()
        cboUF = New ComboBox()
        mskTelefone = New MaskedTextBox()
        txtCidade = New TextBox()
        txtEmail = New TextBox()
        txtCnpjCpf = New TextBox()
        Label7 = New Label()
        Label6 = New Label()
        Label4 = New Label()
        Label5 = New Label()
        txtNomeFantasia = New TextBox()
        Label3 = New Label()
        Label2 = New Label()
        txtRazaoSocial = New TextBox()
        Label1 = New Label()
        TableLayoutPanel1 = New TableLayoutPanel()
        btnCancelar = New Button()
        btnDesativar = New Button()
        btnSalvar = New Button()
        dgvClientes = New DataGridView()
        Panel1.SuspendLayout()
        TableLayoutPanel1.SuspendLayout()
        CType(dgvClientes, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(chkAtivo)
        Panel1.Controls.Add(cboUF)
        Panel1.Controls.Add(mskTelefone)
        Panel1.Controls.Add(txtCidade)
        Panel1.Controls.Add(txtEmail)
        Panel1.Controls.Add(txtCnpjCpf)
        Panel1.Controls.Add(Label7)
        Panel1.Controls.Add(Label6)
        Panel1.Controls.Add(Label4)
        Panel1.Controls.Add(Label5)
        Panel1.Controls.Add(txtNomeFantasia)
        Panel1.Controls.Add(Label3)
        Panel1.Controls.Add(Label2)
        Panel1.Controls.Add(txtRazaoSocial)
        Panel1.Controls.Add(Label1)
        Panel1.Controls.Add(TableLayoutPanel1)
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(1018, 294)
        Panel1.TabIndex = 0
        ' 
        ' chkAtivo
        ' 
        chkAtivo.AutoSize = True
        chkAtivo.Location = New Point(937, 189)
        chkAtivo.Name = "chkAtivo"
        chkAtivo.Size = New Size(66, 24)
        chkAtivo.TabIndex = 7
        chkAtivo.Text = "Ativo"
        chkAtivo.UseVisualStyleBackColor = True
        ' 
        ' cboUF
        ' 
        cboUF.DropDownStyle = ComboBoxStyle.DropDownList
        cboUF.FormattingEnabled = True
        cboUF.Location = New Point(780, 187)
        cboUF.Name = "cboUF"
        cboUF.Size = New Size(151, 28)
        cboUF.TabIndex = 6
        ' 
        ' mskTelefone
        ' 
        mskTelefone.Location = New Point(168, 144)
        mskTelefone.Mask = "(00) 0 0000-0000"
        mskTelefone.Name = "mskTelefone"
        mskTelefone.Size = New Size(219, 27)
        mskTelefone.TabIndex = 3
        ' 
        ' txtCidade
        ' 
        txtCidade.Location = New Point(168, 188)
        txtCidade.Name = "txtCidade"
        txtCidade.Size = New Size(537, 27)
        txtCidade.TabIndex = 5
        ' 
        ' txtEmail
        ' 
        txtEmail.Location = New Point(460, 144)
        txtEmail.Name = "txtEmail"
        txtEmail.Size = New Size(546, 27)
        txtEmail.TabIndex = 4
        ' 
        ' txtCnpjCpf
        ' 
        txtCnpjCpf.Location = New Point(168, 100)
        txtCnpjCpf.Name = "txtCnpjCpf"
        txtCnpjCpf.Size = New Size(838, 27)
        txtCnpjCpf.TabIndex = 2
        ' 
        ' Label7
        ' 
        Label7.AutoSize = True
        Label7.Location = New Point(745, 191)
        Label7.Name = "Label7"
        Label7.Size = New Size(29, 20)
        Label7.TabIndex = 1
        Label7.Text = "UF:"
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Point(103, 191)
        Label6.Name = "Label6"
        Label6.Size = New Size(59, 20)
        Label6.TabIndex = 1
        Label6.Text = "Cidade:"
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(93, 147)
        Label4.Name = "Label4"
        Label4.Size = New Size(69, 20)
        Label4.TabIndex = 1
        Label4.Text = "Telefone:"
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(399, 147)
        Label5.Name = "Label5"
        Label5.Size = New Size(55, 20)
        Label5.TabIndex = 1
        Label5.Text = "E-Mail:"
        ' 
        ' txtNomeFantasia
        ' 
        txtNomeFantasia.Location = New Point(168, 56)
        txtNomeFantasia.Name = "txtNomeFantasia"
        txtNomeFantasia.Size = New Size(838, 27)
        txtNomeFantasia.TabIndex = 1
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(88, 103)
        Label3.Name = "Label3"
        Label3.Size = New Size(74, 20)
        Label3.TabIndex = 1
        Label3.Text = "CNPJ/CPF:"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(52, 59)
        Label2.Name = "Label2"
        Label2.Size = New Size(110, 20)
        Label2.TabIndex = 1
        Label2.Text = "Nome Fantasia:"
        ' 
        ' txtRazaoSocial
        ' 
        txtRazaoSocial.Location = New Point(168, 12)
        txtRazaoSocial.Name = "txtRazaoSocial"
        txtRazaoSocial.Size = New Size(838, 27)
        txtRazaoSocial.TabIndex = 0
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(65, 15)
        Label1.Name = "Label1"
        Label1.Size = New Size(97, 20)
        Label1.TabIndex = 1
        Label1.Text = "Razão Social:"
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 3
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel1.Controls.Add(btnCancelar, 2, 0)
        TableLayoutPanel1.Controls.Add(btnDesativar, 1, 0)
        TableLayoutPanel1.Controls.Add(btnSalvar, 0, 0)
        TableLayoutPanel1.Dock = DockStyle.Bottom
        TableLayoutPanel1.Location = New Point(0, 224)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Size = New Size(1018, 70)
        TableLayoutPanel1.TabIndex = 8
        ' 
        ' btnCancelar
        ' 
        btnCancelar.BackColor = SystemColors.GradientInactiveCaption
        btnCancelar.Dock = DockStyle.Fill
        btnCancelar.Location = New Point(681, 3)
        btnCancelar.Name = "btnCancelar"
        btnCancelar.Size = New Size(334, 64)
        btnCancelar.TabIndex = 7
        btnCancelar.Text = "Cancelar"
        btnCancelar.UseVisualStyleBackColor = False
        ' 
        ' btnDesativar
        ' 
        btnDesativar.BackColor = SystemColors.GradientInactiveCaption
        btnDesativar.Dock = DockStyle.Fill
        btnDesativar.Location = New Point(342, 3)
        btnDesativar.Name = "btnDesativar"
        btnDesativar.Size = New Size(333, 64)
        btnDesativar.TabIndex = 6
        btnDesativar.Text = "Excluir/Desativar" & vbLf
        btnDesativar.UseVisualStyleBackColor = False
        ' 
        ' btnSalvar
        ' 
        btnSalvar.BackColor = SystemColors.GradientInactiveCaption
        btnSalvar.Dock = DockStyle.Fill
        btnSalvar.Location = New Point(3, 3)
        btnSalvar.Name = "btnSalvar"
        btnSalvar.Size = New Size(333, 64)
        btnSalvar.TabIndex = 5
        btnSalvar.Text = "Salvar"
        btnSalvar.UseVisualStyleBackColor = False
        ' 
        ' dgvClientes
        ' 
        dgvClientes.AllowUserToAddRows = False
        dgvClientes.AllowUserToDeleteRows = False
        dgvClientes.BackgroundColor = Color.White
        dgvClientes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvClientes.Dock = DockStyle.Fill
        dgvClientes.Location = New Point(0, 294)
        dgvClientes.MultiSelect = False
        dgvClientes.Name = "dgvClientes"
        dgvClientes.ReadOnly = True
        dgvClientes.RowHeadersWidth = 51
        dgvClientes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvClientes.Size = New Size(1018, 156)
        dgvClientes.TabIndex = 1
        ' 
        ' frmCliente
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1018, 450)
        Controls.Add(dgvClientes)
        Controls.Add(Panel1)
        Name = "frmCliente"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Cadastro de Cliente"
        WindowState = FormWindowState.Maximized
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        TableLayoutPanel1.ResumeLayout(False)
        CType(dgvClientes, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents btnNovo As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents btnLimpar As Button
    Friend WithEvents btnEditar As Button
    Friend WithEvents dgvClientes As DataGridView
    Friend WithEvents mskTelefone As MaskedTextBox
    Friend WithEvents txtCnpjCpf As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtNomeFantasia As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtRazaoSocial As TextBox
    Friend WithEvents txtCidade As TextBox
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents chkAtivo As CheckBox
    Friend WithEvents cboUF As ComboBox
    Friend WithEvents Label7 As Label
    Friend WithEvents btnCancelar As Button
    Friend WithEvents btnDesativar As Button
    Friend WithEvents btnSalvar As Button
End Class
