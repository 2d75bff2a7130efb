<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfigurarBanco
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
        Label1 = New Label()
        txtServidor = New TextBox()
        Label2 = New Label()
        txtBanco = New TextBox()
        chkAutenticacaoWindows = New CheckBox()
        Label3 = New Label()
        txtUsuario = New TextBox()
        Label4 = New Label()
        txtSenha = New TextBox()
        btnTestar = New Button()
        btnSalvar = New Button()
        btnCancelar = New Button()
        lblTitulo = New Label()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(23, 97)
        Label1.Name = "Label1"
        Label1.Size = New Size(94, 20)
        Label1.TabIndex = 0
        Label1.Text = "Servidor SQL"
        ' 
        ' txtServidor
        ' 
        txtServidor.Location = New Point(23, 120)
        txtServidor.Name = "txtServidor"
        txtServidor.Size = New Size(452, 27)
        txtServidor.TabIndex = 0
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(481, 97)
        Label2.Name = "Label2"
        Label2.Size = New Size(117, 20)
        Label2.TabIndex = 0
        Label2.Text = "Nome do banco"
        ' 
        ' txtBanco
        ' 
        txtBanco.Location = New Point(481, 120)
        txtBanco.Name = "txtBanco"
        txtBanco.Size = New Size(268, 27)
        txtBanco.TabIndex = 1
        ' 
        ' chkAutenticacaoWindows
        ' 
        chkAutenticacaoWindows.AutoSize = True
        chkAutenticacaoWindows.Location = New Point(24, 160)
        chkAutenticacaoWindows.Name = "chkAutenticacaoWindows"
        chkAutenticacaoWindows.Size = New Size(236, 24)
        chkAutenticacaoWindows.TabIndex = 2
        chkAutenticacaoWindows.Text = "Usar autenticação do Windows"
        chkAutenticacaoWindows.UseVisualStyleBackColor = True
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(23, 196)
        Label3.Name = "Label3"
        Label3.Size = New Size(59, 20)
        Label3.TabIndex = 0
        Label3.Text = "Usuario"
        ' 
        ' txtUsuario
        ' 
        txtUsuario.Location = New Point(23, 219)
        txtUsuario.Name = "txtUsuario"
        txtUsuario.Size = New Size(204, 27)
        txtUsuario.TabIndex = 2
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(233, 196)
        Label4.Name = "Label4"
        Label4.Size = New Size(49, 20)
        Label4.TabIndex = 0
        Label4.Text = "Senha"
        ' 
        ' txtSenha
        ' 
        txtSenha.Location = New Point(233, 219)
        txtSenha.Name = "txtSenha"
        txtSenha.PasswordChar = "*"c
        txtSenha.Size = New Size(204, 27)
        txtSenha.TabIndex = 3
        ' 
        ' btnTestar
        ' 
        btnTestar.AutoSize = True
        btnTestar.Location = New Point(449, 218)
        btnTestar.Name = "btnTestar"
        btnTestar.Size = New Size(300, 28)
        btnTestar.TabIndex = 4
        btnTestar.Text = "Testar conexão"
        btnTestar.UseVisualStyleBackColor = True
        ' 
        ' btnSalvar
        ' 
        btnSalvar.Font = New Font("Segoe UI", 13.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        btnSalvar.Location = New Point(23, 258)
        btnSalvar.Name = "btnSalvar"
        btnSalvar.Size = New Size(360, 61)
        btnSalvar.TabIndex = 5
        btnSalvar.Text = "Salvar e continuar"
        btnSalvar.UseVisualStyleBackColor = True
        ' 
        ' btnCancelar
        ' 
        btnCancelar.Font = New Font("Segoe UI", 13.8F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        btnCancelar.Location = New Point(389, 258)
        btnCancelar.Name = "btnCancelar"
        btnCancelar.Size = New Size(360, 61)
        btnCancelar.TabIndex = 6
        btnCancelar.Text = "Cancelar"
        btnCancelar.UseVisualStyleBackColor = True
        ' 
        ' lblTitulo
        ' 
        lblTitulo.BackColor = Color.Black
        lblTitulo.Dock = DockStyle.Top
        lblTitulo.Font = New Font("Segoe UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblTitulo.ForeColor = Color.Aquamarine
        lblTitulo.Location = New Point(0, 0)
        lblTitulo.Name = "lblTitulo"
        lblTitulo.Size = New Size(761, 97)
        lblTitulo.TabIndex = 0
        lblTitulo.Text = "Servidor SQL"
        ' 
        ' frmConfigurarBanco
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(761, 346)
        Controls.Add(btnCancelar)
        Controls.Add(btnSalvar)
        Controls.Add(btnTestar)
        Controls.Add(chkAutenticacaoWindows)
        Controls.Add(txtBanco)
        Controls.Add(Label2)
        Controls.Add(txtSenha)
        Controls.Add(Label4)
        Controls.Add(txtUsuario)
        Controls.Add(Label3)
        Controls.Add(txtServidor)
        Controls.Add(lblTitulo)
        Controls.Add(Label1)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmConfigurarBanco"
        StartPosition = FormStartPosition.CenterScreen
        Text = "frmConfigurarBanco"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents txtServidor As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtBanco As TextBox
    Friend WithEvents chkAutenticacaoWindows As CheckBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtUsuario As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtSenha As TextBox
    Friend WithEvents btnTestar As Button
    Friend WithEvents btnSalvar As Button
    Friend WithEvents btnCancelar As Button
    Friend WithEvents lblTitulo As Label
End Class
